' Reads and writes named values in an XML configuration file kept in the application folder.
' DameValorNodo loads the file and lets BuscarNodo walk it recursively for an element whose name
' or key attribute matches. GuardaValorNodo scans only the third level below the root, under
' elements whose name contains "Setting", and saves the file after changing the first match.
' IsBlank treats DBNull, Nothing and empty text alike.
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO

Module General
    Private configFile As String = "Ahora_Impresion.exe.config"

    Public Function DameValorNodo(aNodo As String) As String
        Dim xml As XmlDocument = New XmlDocument

        Dim aFile As String = My.Application.Info.DirectoryPath

        Dim Valor As String = ""
        ' Adds the separator so that plain concatenation with the file name yields a path.
        If Not aFile.EndsWith("\") Then aFile += "\"
        xml.Load(aFile + configFile)
        BuscarNodo(xml.DocumentElement, aNodo, Valor)
        ' Stays "" when no element matches.
        Return Valor
    End Function
    Public Function GuardaValorNodo(aNodo As String, aValor As String) As Boolean
        Dim settings As XmlWriterSettings = New XmlWriterSettings()
        settings.Indent = True

        Dim xmla As XmlDocument = New XmlDocument()
        ' The same file that DameValorNodo reads, in the application folder.
        Dim aFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, configFile)
        xmla.Load(aFile)
        Dim root As XmlNode = xmla.DocumentElement
        For Each second As XmlNode In root.ChildNodes
            For Each third As XmlNode In second.ChildNodes

                If InStr(third.Name, "Setting") > 0 Then
                    For Each fourth As XmlNode In third.ChildNodes
                        ' Finds the entry by searching its markup for the quoted key, so any
                        ' attribute equal to aNodo matches. The new value goes into the entry's
                        ' first child node.
                        If InStr(fourth.OuterXml, """" & aNodo & """") > 0 Then
                            fourth.ChildNodes(0).InnerText = aValor
                            If aValor = "" Then
                                fourth.ChildNodes(0).InnerText = ""
                            End If
                            xmla.Save(aFile)
                            GuardaValorNodo = True
                            GoTo FIN
                        End If
                    Next
                End If
            Next
        Next
' With no match the file is not saved and the result is left at False.
FIN:

    End Function
    Public Function IsBlank(ByVal aValue As Object) As Boolean
        ' OrElse short-circuits, so ToString is reached only for a non-null value.
        Return (Information.IsDBNull(aValue) OrElse Information.IsNothing(aValue) OrElse aValue.ToString = "")
    End Function
    Private Sub BuscarNodo(NodoOrigen As XmlNode, NodoBuscado As String, ByRef Valor As String)
        Dim nodo As XmlNode

        For Each nodo In NodoOrigen.ChildNodes
            ' For a name match, the connectionString attribute wins over inner text. For example,
            ' <setting name="X"><value>5</value></setting> gives "5".
            If Not nodo.Attributes Is Nothing AndAlso Not nodo.Attributes.GetNamedItem("name") Is Nothing AndAlso nodo.Attributes.GetNamedItem("name").Value = NodoBuscado Then
                If Not nodo.Attributes.GetNamedItem("connectionString") Is Nothing Then
                    Valor = nodo.Attributes.GetNamedItem("connectionString").Value
                Else
                    Valor = nodo.InnerText
                End If
                Exit Sub
            ElseIf Not nodo.Attributes Is Nothing AndAlso Not nodo.Attributes.GetNamedItem("key") Is Nothing AndAlso nodo.Attributes.GetNamedItem("key").Value = NodoBuscado Then
                Valor = nodo.Attributes.GetNamedItem("value").Value
                Exit Sub
            End If
            If nodo.HasChildNodes Then
                ' Valor is ByRef. Exit Sub leaves only the current level, so the caller's loop
                ' goes on, and a later match can overwrite Valor.
                BuscarNodo(nodo, NodoBuscado, Valor)
            End If
        Next
    End Sub
End Module
