' Part of the SQL Server stand-in: the tokens of one TDS response, sent in packets.
Imports System.Data.Common
Imports MySqlConnector

''' <summary>
''' Collects the tokens of one TDS response in memory, then cuts them into packets: Sesion fills one
''' Respuesta per client message and calls Envia once, after every token is written. Unlike SQL
''' Server, it describes MariaDB columns with a small fixed set of types.
''' </summary>
Class Respuesta
    Public Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10
    Public Const TOKEN_DONE As Byte = &HFD, TOKEN_DONEPROC As Byte = &HFE, TOKEN_DONEINPROC As Byte = &HFF
    Public Const TOKEN_ERROR As Byte = &HAA, TOKEN_INFO As Byte = &HAB

    ' SQL_Latin1_General_CP1_CI_AS: strings of varchar parameters come in code page 1252.
    Public Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ' How each MariaDB column goes out: the type SQL Server would give for it.
    Enum TipoTds
        Entero4
        Entero8
        Bit
        Flotante
        [Decimal]
        FechaHora
        Texto
    End Enum

    Private ReadOnly pDatos As New MemoryStream
    Private ReadOnly pEscritor As New BinaryWriter(pDatos)

    Sub B(aValor As Integer)
        pEscritor.Write(CByte(aValor))
    End Sub

    Sub U16(aValor As Integer)
        pEscritor.Write(CUShort(aValor))
    End Sub

    Sub I32(aValor As Integer)
        pEscritor.Write(aValor)
    End Sub

    Sub I64(aValor As Long)
        pEscritor.Write(aValor)
    End Sub

    Sub Bytes(aValor As Byte())
        pEscritor.Write(aValor)
    End Sub

    Sub BVarchar(aTexto As String)
        B(aTexto.Length)
        Bytes(Encoding.Unicode.GetBytes(aTexto))
    End Sub

    Sub UsVarchar(aTexto As String)
        U16(aTexto.Length)
        Bytes(Encoding.Unicode.GetBytes(aTexto))
    End Sub

    ' A token whose body follows its USHORT length.
    Sub Token(aToken As Byte, aCuerpo As Action(Of Respuesta))
        Dim r As New Respuesta
        aCuerpo(r)
        B(aToken)
        U16(CInt(r.pDatos.Length))
        Bytes(r.pDatos.ToArray())
    End Sub

    Sub Done(aToken As Byte, aEstado As Integer, aComando As Integer, aFilas As Long)
        B(aToken)
        U16(aEstado)
        U16(aComando)
        I64(aFilas)
    End Sub

    ' An ERROR token, or an INFO token that the client hands to its InfoMessage event.
    Sub Mensaje(aToken As Byte, aNumero As Integer, aClase As Integer, aTexto As String, aProcedimiento As String)
        ' Unlike SQL Server, the state and the line number are always 1 and the server name is
        ' always "SqlServer", whatever statement failed.
        Token(aToken, Sub(r)
                          r.I32(aNumero)
                          r.B(1)
                          r.B(aClase)
                          r.UsVarchar(Left(aTexto, 4000))
                          r.BVarchar("SqlServer")
                          r.BVarchar(aProcedimiento)
                          r.I32(1)
                      End Sub)
    End Sub

    Sub EnvChange(aTipo As Integer, aNuevo As String, aViejo As String)
        Token(&HE3, Sub(r)
                        r.B(aTipo)
                        r.BVarchar(aNuevo)
                        r.BVarchar(aViejo)
                    End Sub)
    End Sub

    ' COLMETADATA of the reader's current result set; returns each column's type and scale.
    Function Columnas(aLector As MySqlDataReader) As (Tipo As TipoTds, Escala As Integer)()
        Dim lEsquema = aLector.GetColumnSchema()
        Dim lColumnas = lEsquema.Select(Function(c) (TipoDe(c), If(c.NumericScale, 0))).ToArray()
        B(&H81)
        U16(lColumnas.Length)
        For i As Integer = 0 To lColumnas.Length - 1
            I32(0)
            U16(1)
            Select Case lColumnas(i).Item1
                Case TipoTds.Entero4 : B(&H26) : B(4)
                Case TipoTds.Entero8 : B(&H26) : B(8)
                Case TipoTds.Bit : B(&H68) : B(1)
                Case TipoTds.Flotante : B(&H6D) : B(8)
                ' Every decimal is announced with precision 38 and 17 bytes, not with the column's
                ' own precision as SQL Server does.
                Case TipoTds.Decimal : B(&H6A) : B(17) : B(38) : B(lColumnas(i).Item2)
                Case TipoTds.FechaHora : B(&H6F) : B(8)
                ' Any other column, text or not, goes out as nvarchar(max), where SQL Server would
                ' give the column's own type and length.
                Case Else : B(&HE7) : U16(&HFFFF) : Bytes(Colacion)
            End Select
            BVarchar(lEsquema(i).ColumnName)
        Next
        Return lColumnas
    End Function

    Private Shared Function TipoDe(aColumna As DbColumn) As TipoTds
        Select Case Type.GetTypeCode(aColumna.DataType)
            Case TypeCode.Boolean : Return TipoTds.Bit
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return TipoTds.Entero4
            ' MariaDB gives BIGINT to integer literals and their unions, where SQL Server gives int:
            ' a width of up to 11 digits holds what an int holds.
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return If(aColumna.ColumnSize <= 11, TipoTds.Entero4, TipoTds.Entero8)
            Case TypeCode.Single, TypeCode.Double : Return TipoTds.Flotante
            Case TypeCode.Decimal : Return TipoTds.Decimal
            Case TypeCode.DateTime : Return TipoTds.FechaHora
            Case Else : Return TipoTds.Texto
        End Select
    End Function

    Sub Fila(aColumnas As (Tipo As TipoTds, Escala As Integer)(), aLector As MySqlDataReader)
        B(&HD1)
        For i As Integer = 0 To aColumnas.Length - 1
            Dim oValor As Object = aLector.GetValue(i)
            Dim lNulo As Boolean = IsDBNull(oValor)
            Select Case aColumnas(i).Tipo
                Case TipoTds.Texto
                    ' nvarchar(max), sent as one PLP chunk.
                    If lNulo Then I64(-1) : Continue For
                    Dim lTexto As Byte() = Encoding.Unicode.GetBytes(If(TypeOf oValor Is Byte(), Encoding.UTF8.GetString(DirectCast(oValor, Byte())), oValor.ToString()))
                    I64(lTexto.Length)
                    If lTexto.Length > 0 Then I32(lTexto.Length) : Bytes(lTexto)
                    I32(0)
                Case Else
                    If lNulo Then B(0) : Continue For
                    Select Case aColumnas(i).Tipo
                        Case TipoTds.Entero4 : B(4) : I32(Convert.ToInt32(oValor))
                        Case TipoTds.Entero8 : B(8) : I64(Convert.ToInt64(oValor))
                        Case TipoTds.Bit : B(1) : B(If(Convert.ToBoolean(oValor), 1, 0))
                        Case TipoTds.Flotante : B(8) : pEscritor.Write(Convert.ToDouble(oValor))
                        Case TipoTds.Decimal
                            Dim lDecimal As Decimal = Convert.ToDecimal(oValor)
                            Dim lEntero As Decimal = Math.Abs(lDecimal)
                            For k As Integer = 1 To aColumnas(i).Escala
                                lEntero *= 10
                            Next
                            Dim lPartes As Integer() = Decimal.GetBits(Decimal.Truncate(lEntero))
                            B(17) : B(If(lDecimal < 0, 0, 1)) : I32(lPartes(0)) : I32(lPartes(1)) : I32(lPartes(2)) : I32(0)
                        Case TipoTds.FechaHora
                            Dim lFecha As DateTime = Convert.ToDateTime(oValor)
                            B(8) : I32((lFecha.Date - New DateTime(1900, 1, 1)).Days)
                            I32(CInt(Math.Min(Math.Round(lFecha.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
                    End Select
            End Select
        Next
    End Sub

    ' Sends the response as packets of type 4 (tabular result) of at most aTamano bytes.
    Sub Envia(aFlujo As Stream, aTamano As Integer)
        Dim lDatos As Byte() = pDatos.ToArray()
        Dim lPos As Integer = 0, lId As Integer = 1, lUltimo As Boolean
        Do
            Dim n As Integer = Math.Min(aTamano - 8, lDatos.Length - lPos)
            lUltimo = lPos + n >= lDatos.Length
            ' The SPID bytes are always 0, where SQL Server puts the session's id.
            aFlujo.Write({4, If(lUltimo, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(lId And &HFF), 0})
            aFlujo.Write(lDatos, lPos, n)
            lPos += n
            lId += 1
        Loop Until lUltimo
        aFlujo.Flush()
    End Sub
End Class
