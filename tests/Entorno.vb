Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.ServiceProcess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: the program's config file as shipped, these rows in the ERP
''' database behind the SQL Server stand-in (started by stubs/start.sh), and the service of the
''' ServiceName setting registered, stopped, with the service stand-in.
''' </summary>
Public MustInherit Class Entorno
    Protected Const FilasIniciales As String =
        "DELETE FROM Lornevan_Configuracion; DELETE FROM eFactura_Objetos_Configuracion; DELETE FROM Envios_Mail_Pendientes; " &
        "DELETE FROM Envios_Mail_Pendientes_Errores; DELETE FROM Empresa; DELETE FROM Delegaciones; " &
        "INSERT INTO Lornevan_Configuracion VALUES ('ENVIO_CORREO_AUTOMATICO', -1, 'ON'), ('SERVIDOR_SERVICIO', -1, ''); " &
        "INSERT INTO eFactura_Objetos_Configuracion VALUES ('FACTURAS', 'Facturas', 1, " &
        "'<Grid><Email><Width>200</Width></Email><IdDocObjeto><Visible>false</Visible></IdDocObjeto><Descrip><ReadOnly>true</ReadOnly><AutoSizeMode>16</AutoSizeMode></Descrip></Grid>'), " &
        "('PEDIDOS', 'Pedidos', 1, NULL), ('ALBARANES', 'Albaranes', 0, NULL); " &
        "INSERT INTO Envios_Mail_Pendientes (Objeto, IdDocObjeto, IdDocumento, Descrip, EMail, EMail_CC, EMail_CCO) VALUES " &
        "('FACTURAS', 101, 1, 'Factura 101', 'uno@example.com', NULL, NULL), ('FACTURAS', 102, 2, 'Factura 102', 'dos@example.com', 'cc@example.com', NULL), " &
        "('PEDIDOS', 201, 3, 'Pedido 201', 'tres@example.com', NULL, NULL); " &
        "INSERT INTO Envios_Mail_Pendientes_Errores (Objeto, IdDocObjeto, Descrip, Numero, Fecha_Hora) VALUES " &
        "('FACTURAS', 101, 'Buzón lleno', 2, '2026-01-02 10:00:00'), ('FACTURAS', 0, 'Módulo sin plantilla', 1, '2026-01-02 10:00:00'), ('FACTURAS', 102, 'Otro', 1, '2026-01-02 10:00:00'); " &
        "INSERT INTO Empresa VALUES (1, 'Empresa Uno', NULL), (2, 'Empresa Dos', 'Antigua'); " &
        "INSERT INTO Delegaciones VALUES (1, 1, 'Central'), (2, 1, 'Norte'), (3, 2, 'Sur')"

    Protected Sub New()
        File.Copy("Tests.dll.config", "Ahora_Impresion.exe.config", True)
        File.WriteAllText(ServiceController.Fichero, General.DameValorNodo("ServiceName") & "=Stopped")
        File.Delete(ComoElPrograma(My.Settings).LocalUserConfigFilename)
        My.Settings.FormDefecto = "FACTURAS"
        Dim oCn As AhoraConexion = Conecta()
        Assert.True(oCn.ExecuteSql(FilasIniciales))
        oCn.Desconectar("")
    End Sub

    Protected Shared Function Conecta() As AhoraConexion
        Dim oCn As New AhoraConexion(General.DameValorNodo("Server"), General.DameValorNodo("BBDD"), General.DameValorNodo("User"), General.DameValorNodo("Password"))
        Dim sErr As String = ""
        Assert.True(oCn.Conectar(sErr), sErr)
        Return oCn
    End Function

    ' Points aSettings at the program's config file, as the program started here reads and writes
    ' them (Mono's settings provider takes the entry assembly's, which the test host has not), and
    ' gives the files it uses, the user's among them.
    Friend Shared Function ComoElPrograma(aSettings As My.MySettings) As ExeConfigurationFileMap
        Dim oProveedor As Object = GetType(LocalFileSettingsProvider).GetField("impl", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(aSettings.Providers("LocalFileSettingsProvider"))
        oProveedor.GetType().GetMethod("CreateExeMap", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oProveedor, Nothing)
        ComoElPrograma = oProveedor.GetType().GetField("exeMapCurrent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oProveedor)
        ComoElPrograma.ExeConfigFilename = Path.GetFullPath("Ahora_Impresion.exe.config")
    End Function

    ' The first column of the first row, with the values as parameters @p0, @p1...
    Protected Shared Function Valor(aSQL As String, ParamArray aValores() As Object) As Object
        Dim oCn As AhoraConexion = Conecta()
        Using lCmd As New SqlCommand(aSQL, oCn.SqlConnection)
            For i As Integer = 0 To aValores.Length - 1
                lCmd.Parameters.AddWithValue("@p" & i, aValores(i))
            Next
            Valor = lCmd.ExecuteScalar()
        End Using
        oCn.Desconectar("")
    End Function

    ' A private member of the program's forms, as its own events reach it.
    Protected Shared Function Llama(aObjeto As Object, aMetodo As String, ParamArray aArgumentos() As Object) As Object
        Return aObjeto.GetType().GetMethod(aMetodo, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(aObjeto, aArgumentos)
    End Function
End Class

''' <summary>
''' Answers the modal dialogs that the code under test opens: a message box is kept as
''' "caption: text" and answered Yes (or OK); another dialog is handed once to Accion, posted to
''' its own message loop.
''' </summary>
Public Class Dialogos
    Implements IDisposable
    Public ReadOnly Mensajes As New List(Of String)
    Public Property Accion As Action(Of Form)
    Private ReadOnly pVistos As New HashSet(Of Form)
    Private WithEvents pReloj As New Timer With {.Interval = 100, .Enabled = True}

    Private Sub Tick(sender As Object, e As EventArgs) Handles pReloj.Tick
        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If oForm.GetType().Name = "MessageBoxForm" Then
                Mensajes.Add(oForm.Text & ": " & oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm).ToString())
                oForm.DialogResult = DialogResult.Yes
            ElseIf oForm.Modal AndAlso Accion IsNot Nothing AndAlso pVistos.Add(oForm) Then
                oForm.BeginInvoke(Accion, oForm)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pReloj.Dispose()
    End Sub
End Class
