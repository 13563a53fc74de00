Imports System.Data.SqlClient
Imports System.Net.Mail

''' <summary>
''' The manual send behind Pantalla's "Enviar": every row of Envios_Mail_Pendientes goes out as one
''' mail through the server, port and sender of the config file's system.net/mailSettings section.
''' A sent row leaves the table; a failed one writes its error, or raises its tries, in
''' Envios_Mail_Pendientes_Errores.
''' </summary>
Public Class Procesos
    Public Property EsServicio As Boolean
    Public Property Server As String
    Public Property BBDD As String
    Public Property User As String
    Public Property Password As String

    ''' <summary>
    ''' True only when the connection opened and every pending mail went out.
    ''' </summary>
    Public Function _MandaEmail() As Boolean
        Dim lConexion As New AhoraConexion(Server, BBDD, User, Password)
        Dim sErr As String = ""
        Dim lRet As Boolean = True

        If Not lConexion.Conectar(sErr) Then Return False

        Dim rsPendientes As DataTable = lConexion.OpenDataTable("SELECT IdDoc, Objeto, IdDocObjeto, IdDocumento, Descrip, EMail, EMail_CC, EMail_CCO, FicheroDocumento, FicheroEmail FROM Envios_Mail_Pendientes", sErr)
        If rsPendientes Is Nothing Then Return False

        For Each oRow As DataRow In rsPendientes.Rows
            Dim oRegistro As New Registro With {
                .IdDoc = oRow("IdDoc"),
                .Objeto = SharedUtils.IsNull(oRow("Objeto"), ""),
                .IdDocObjeto = SharedUtils.IsNull(oRow("IdDocObjeto"), 0),
                .IdDocumento = SharedUtils.IsNull(oRow("IdDocumento"), 0),
                .Descrip = SharedUtils.IsNull(oRow("Descrip"), ""),
                .EMail = SharedUtils.IsNull(oRow("EMail"), ""),
                .EMail_CC = SharedUtils.IsNull(oRow("EMail_CC"), ""),
                .EMail_CCO = SharedUtils.IsNull(oRow("EMail_CCO"), ""),
                .FicheroDocumento = SharedUtils.IsNull(oRow("FicheroDocumento"), ""),
                .FicheroEmail = SharedUtils.IsNull(oRow("FicheroEmail"), "")
            }

            Try
                MandaRegistro(oRegistro)
                Ejecuta(lConexion, "DELETE FROM Envios_Mail_Pendientes WHERE IdDoc = @IdDoc", New SqlParameter("@IdDoc", oRegistro.IdDoc))
            Catch ex As Exception
                lRet = False
                GuardaError(lConexion, oRegistro, ex.Message)
            End Try
        Next

        lConexion.Desconectar(sErr)
        Return lRet
    End Function

    Private Sub MandaRegistro(aRegistro As Registro)
        Using oMensaje As New MailMessage()
            AnadeDirecciones(oMensaje.To, aRegistro.EMail)
            AnadeDirecciones(oMensaje.CC, aRegistro.EMail_CC)
            AnadeDirecciones(oMensaje.Bcc, aRegistro.EMail_CCO)
            oMensaje.Subject = aRegistro.Descrip
            oMensaje.Body = If(aRegistro.FicheroEmail <> "", IO.File.ReadAllText(aRegistro.FicheroEmail), "")
            If aRegistro.FicheroDocumento <> "" Then oMensaje.Attachments.Add(New Attachment(aRegistro.FicheroDocumento))

            Using oSmtp As New SmtpClient()
                oSmtp.Send(oMensaje)
            End Using
        End Using
    End Sub

    ' Several addresses go in one field separated by ";".
    Private Sub AnadeDirecciones(aLista As MailAddressCollection, aDirecciones As String)
        For Each sDireccion As String In aDirecciones.Split(";"c)
            If sDireccion.Trim() <> "" Then aLista.Add(sDireccion.Trim())
        Next
    End Sub

    ' The first failure of a document adds its error row; later ones raise Numero.
    Private Sub GuardaError(aConexion As AhoraConexion, aRegistro As Registro, aError As String)
        Dim lParametros() As SqlParameter = {
            New SqlParameter("@Objeto", aRegistro.Objeto),
            New SqlParameter("@IdDocObjeto", aRegistro.IdDocObjeto),
            New SqlParameter("@Descrip", aError),
            New SqlParameter("@Fecha_Hora", Now)}

        If Ejecuta(aConexion, "UPDATE Envios_Mail_Pendientes_Errores SET Descrip = @Descrip, Numero = Numero + 1, Fecha_Hora = @Fecha_Hora " &
                   "WHERE Objeto = @Objeto AND IdDocObjeto = @IdDocObjeto", lParametros) = 0 Then
            Ejecuta(aConexion, "INSERT INTO Envios_Mail_Pendientes_Errores (Objeto, IdDocObjeto, Descrip, Numero, Fecha_Hora) " &
                    "VALUES (@Objeto, @IdDocObjeto, @Descrip, 1, @Fecha_Hora)", lParametros)
        End If
    End Sub

    Private Function Ejecuta(aConexion As AhoraConexion, aSQL As String, ParamArray aParametros() As SqlParameter) As Integer
        Using lCmd As New SqlCommand(aSQL, aConexion.SqlConnection)
            lCmd.Parameters.AddRange(aParametros)
            Ejecuta = lCmd.ExecuteNonQuery()
            ' A parameter belongs to one command at a time: clearing lets the caller use it again.
            lCmd.Parameters.Clear()
        End Using
    End Function
End Class
