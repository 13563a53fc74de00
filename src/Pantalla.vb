' Runs a Windows Forms screen that lists documents waiting to be mailed and lets the user start or
' stop a named Windows service that sends them. The constructor reads the connection settings and
' opens the database through AhoraConexion before Load runs. Load checks the service status and,
' only when the connection is open, builds the "Ver" menu before the grid, because the grid label
' is looked up in the menu's list. The chosen object key is kept in My.Settings.FormDefecto, which
' the menu click and CargaGrid share. Editing a row writes its addresses back to
' Envios_Mail_Pendientes, and entering a row fills the error grid.
Imports System.ServiceProcess

Public Class Pantalla
    ''' <summary>
    ''' Server, database, user and password are read from the configuration nodes in
    ''' Inicializa_Settings and are passed on unchanged to Procesos when sending by hand.
    ''' </summary>
    Private pServer As String
    Private pBBDD As String
    Private pUser As String
    Private pPassword As String

    ''' <summary>
    ''' Machine that hosts the service, read from the SERVIDOR_SERVICIO database parameter. When it
    ''' is blank, service lookups use the local machine.
    ''' </summary>
    Private pServidor_Servicio As String
    Private pNombre_Servicio As String

    ''' <summary>
    ''' Replaced by a new instance each time Inicializa_Settings runs with a non-blank server. Every
    ''' data method goes through this connection.
    ''' </summary>
    Private pAhora_Conexion As AhoraConexion

    'Datos iniciales de checkList. Lo cargamos desde la BBDD
    Private slMenu As New SortedList(Of String, String)


    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Cargamos los datos necesarios de los settings
        Inicializa_Settings()

    End Sub


    Private Sub Pantalla_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Dim lServicios() As ServiceController
            Dim sServicio As ServiceController
            Dim i As Integer
            Dim lServicioNoEncontrado As Boolean = True

            ' Si no hay servicio instalado... no mostrar nada
            btnIniciar.Enabled = False
            btnDetener.Enabled = False
            lbServicio.Visible = False


            If Not IsBlank(pServidor_Servicio) Then
                Try
                    ' If the remote machine cannot be reached, the lookup falls back to the
                    ' services on the local machine after warning the user.
                    lServicios = ServiceController.GetServices(pServidor_Servicio)
                Catch ex As Exception
                    MsgBox("Error accediendo al servidor de servicio especificado - no se utilizará el servicio", MsgBoxStyle.Critical, "Error")
                    lServicios = ServiceController.GetServices()
                End Try
            Else
                lServicios = ServiceController.GetServices()
            End If

            For i = 0 To lServicios.Length - 1
                If lServicios(i).ServiceName = pNombre_Servicio Then

                    lbServicio.Visible = True
                    lServicioNoEncontrado = False

                    sServicio = lServicios(i)

                    ' Only Stopped counts as stopped. Any other status, such as StartPending or
                    ' Paused, shows the running icon and enables only Detener. Image index 0 is
                    ' the stopped icon and index 1 the running one.
                    If sServicio.Status = ServiceControllerStatus.Stopped Then
                        Icono.Image = ImageList1.Images(0)
                        lbServicio.Text = "Servicio Detenido"
                        btnDetener.Enabled = False
                        btnIniciar.Enabled = True
                        ' Manual sending is enabled only while the service is stopped.
                        btnEnviar.Enabled = True
                    Else
                        Icono.Image = ImageList1.Images(1)
                        lbServicio.Text = "Servicio Funcionando"
                        btnDetener.Enabled = True
                        btnIniciar.Enabled = False
                        btnEnviar.Enabled = False
                    End If

                    Exit For
                End If
            Next

            ' With no matching service, both buttons are hidden rather than just disabled.
            If lServicioNoEncontrado Then
                btnIniciar.Visible = False
                btnDetener.Visible = False
                lbServicio.Visible = False

            End If

            grdErrores.ReadOnly = True

            ' The menu must be loaded before the grid, since CargaGrid reads the label from
            ' slMenu. If the connection failed in Inicializa_Settings, neither is loaded.
            If pAhora_Conexion.Estado = ConnectionState.Open Then

                Call CargaMenu()
                Call CargaGrid()

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error Load_Form")

        End Try

    End Sub

    ''' <summary>
    ''' Loads the settings and connects in sequence. It exits early, leaving pServidor_Servicio
    ''' unchanged, when the connection fails or ENVIO_CORREO_AUTOMATICO is not exactly "ON".
    ''' </summary>
    Sub Inicializa_Settings()
        Dim sErr As String = ""

        Try
            pNombre_Servicio = General.DameValorNodo("ServiceName")
            pServer = General.DameValorNodo("Server")
            pBBDD = General.DameValorNodo("BBDD")
            pUser = General.DameValorNodo("User")
            pPassword = General.DameValorNodo("Password")
            ' Si está en blanco no me deja inicializarlo.
            If pPassword Is Nothing Then
                pPassword = ""
            End If

            If Not IsBlank(pServer) Then
                pAhora_Conexion = New AhoraConexion(pServer, pBBDD, pUser, pPassword)

                ' Conectar returns the error text in sErr, which is then shown in the message.
                If Not pAhora_Conexion.Conectar(sErr) Then
                    MsgBox("Error conectando a base de datos: " & sErr, MsgBoxStyle.Critical, "Error")
                    Exit Sub
                End If

                ' Comprobamos que tenemos activado el parámetro de envío automático. SI no, no se enviará nada.
                If pAhora_Conexion.DameValorParametro("ENVIO_CORREO_AUTOMATICO") <> "ON" Then
                    MsgBox("AVISO: el parámetro ENVIO_CORREO_AUTOMATICO no está activado. No se podrán enviar los documentos.", MsgBoxStyle.Exclamation, "AVISO")
                    Exit Sub
                End If

                pServidor_Servicio = pAhora_Conexion.DameValorParametro("SERVIDOR_SERVICIO")

            Else
                ' A blank server means the connection was never configured. The message is shown
                ' and the application then terminates outright.
                MsgBox("Debe de reiniciar la aplicación para aplicar los cambios", MsgBoxStyle.Critical, "Configuración")
                End

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error Inicializa_Setting")

        End Try

    End Sub


    ''' <summary>
    ''' After the configuration dialog closes, the settings are reloaded, which builds a new
    ''' connection, and then the menu and grid are rebuilt on that connection. If the server is
    ''' still blank, Inicializa_Settings ends the application.
    ''' </summary>
    Private Sub mnu_Configuracion_Click(sender As Object, e As EventArgs) Handles mnu_Configuracion.Click

        Dim form As New eFactura_Config

        Try
            form.ShowDialog()
            ' Recargamos los parámetros
            Inicializa_Settings()

            ' Cargamos el menú
            Call CargaMenu()

            Call CargaGrid()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")

        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the "Ver" drop-down from the enabled rows of eFactura_Objetos_Configuracion. Each
    ''' item carries its object key in Tag, and slMenu is rebuilt alongside the items.
    ''' </summary>
    Sub CargaMenu()
        Dim oRs As New DataTable
        Dim sErr As String = ""


        Try
            If pAhora_Conexion IsNot Nothing Then


                oRs = pAhora_Conexion.OpenDataTable("SELECT Objeto, Descrip FROM eFactura_Objetos_Configuracion WHERE Habilitado = 1 ORDER BY Objeto", sErr)


                ' With no rows, the method returns before removing anything, so the previous menu
                ' and slMenu stay as they were.
                If oRs.Rows.Count = 0 Then Exit Sub

                For Each sTool As ToolStripItem In mnu_Main.Items
                    If sTool.Text = "Ver" Then
                        slMenu.Clear()
                        ' Removing the item changes the collection being enumerated, so the loop
                        ' must exit right after this.
                        mnu_Main.Items.Remove(sTool)
                        sTool.Dispose()
                        Exit For
                    End If
                Next

                Dim oMenu As ToolStripMenuItem
                Dim sMenu As ToolStripMenuItem

                oMenu = New ToolStripMenuItem("Ver")

                For Each oRow As DataRow In oRs.Rows

                    sMenu = New ToolStripMenuItem(CStr(oRow("Descrip")))
                    sMenu.Tag = CStr(oRow("Objeto"))

                    AddHandler sMenu.Click, AddressOf menuModulo_Click
                    oMenu.DropDownItems.Add(sMenu)

                    'Mantenemos array con el nombre del módulo y su descripción.
                    slMenu.Add(oRow("Objeto"), oRow("Descrip"))


                Next
                mnu_Main.Items.Add(oMenu)


            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Carga Menú")

        End Try


    End Sub


    ''' <summary>
    ''' Stores the clicked item's object key as the default module and saves it, so the choice
    ''' persists across runs before the grid reloads.
    ''' </summary>
    Private Sub menuModulo_Click(sender As Object, e As EventArgs)

        Try

            Dim oMenu As ToolStripMenuItem
            oMenu = sender

            If oMenu Is DBNull.Value Then Exit Sub

            My.Settings.FormDefecto = oMenu.Tag
            My.Settings.Save()

            Call CargaGrid()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Click Menú")

        End Try

    End Sub


    ' Primer campo ha de ser el objeto!!!!!!
    Sub CargaGrid()

        Dim rsTemp As New DataTable
        Dim rsModulo As New DataTable
        Dim sErr As String = ""

        Try

            ' Both grids are cleared first, so any failure below leaves them empty instead of
            ' showing the previous module's data.
            grdFacturas.DataSource = Nothing
            grdErrores.DataSource = Nothing


            If pAhora_Conexion IsNot Nothing Then
                ' Comprobamos qué objetos hay que enviar. Por defecto se envían todos.

                Dim Param_SP(0) As SqlClient.SqlParameter

                If Not pAhora_Conexion Is Nothing Then
                    If Not pAhora_Conexion.EjecutaStoredProcedure("pObjetos_Envios_Electronicos_Comprobar", Param_SP, sErr) Then
                        MsgBox("Error comprobando objetos a enviar." & sErr, MsgBoxStyle.Critical, "Comprobar")
                        Exit Sub
                    End If
                End If


                ' The SortedList indexer throws if FormDefecto is not an enabled object in slMenu.
                ' The catch then reports it and the grids stay empty.
                lblModulo.Text = slMenu(My.Settings.FormDefecto)

                '   obtenemos la configuración del grid
                rsModulo = pAhora_Conexion.OpenDataTable("SELECT XMLConfiguracion FROM eFactura_Objetos_Configuracion WHERE Objeto = '" & Replace(My.Settings.FormDefecto, "'", "''") & "'", sErr)

                Dim xmlDoc As Xml.XmlDocument = Nothing
                ' A missing configuration row or a NULL XMLConfiguracion leaves xmlDoc as Nothing,
                ' and the columns keep their default layout.
                If rsModulo.Rows.Count <> 0 Then
                    ' Antes de dar error comprobamos que tenga algo relleno. Es posible que no todos los objetos tengan xmlDoc
                    If Not rsModulo.Rows(0)("XMLConfiguracion") Is DBNull.Value Then
                        xmlDoc = New Xml.XmlDocument
                        xmlDoc.InnerXml = rsModulo.Rows(0)("XMLConfiguracion").ToString
                    End If
                End If


                ' The stored procedure receives the object key and returns the pending documents
                ' for that module. Its columns become the grid columns.
                rsTemp = pAhora_Conexion.OpenDataTable("EXEC peFactura_Envios " & My.Settings.FormDefecto, sErr)


                If rsTemp Is Nothing Then
                    Throw New Exception("Error recuperando datos. Revise la vista asociada al módulo.")
                Else

                    ' Llenamos el data grid
                    grdFacturas.DataSource = rsTemp

                    ' Solo cargamos los datos del grid si hay datos en el rsTemp
                    For Each column As DataGridViewColumn In grdFacturas.Columns

                        ' Sacamos las propiedades de la columna si no están en el documento xml
                        If Not xmlDoc Is DBNull.Value Then
                            If Not xmlDoc Is Nothing Then
                                Dim node As Xml.XmlNode

                                ' Settings are looked up by column name under Grid. For example,
                                ' <Grid><Email><Width>120</Width></Email></Grid> sets the Email
                                ' column to width 120. Each setting is optional and is applied on
                                ' its own.
                                node = xmlDoc.SelectSingleNode("Grid/" & column.Name & "/Visible")
                                If Not node Is Nothing Then column.Visible = CBool(node.InnerText)

                                node = xmlDoc.SelectSingleNode("Grid/" & column.Name & "/ReadOnly")
                                If Not node Is Nothing Then column.ReadOnly = CBool(node.InnerText)

                                node = xmlDoc.SelectSingleNode("Grid/" & column.Name & "/AutoSizeMode")
                                If Not node Is Nothing Then
                                    ' The number is cast to DataGridViewAutoSizeColumnMode. A Fill
                                    ' column also gets a 30-pixel minimum width so it cannot
                                    ' collapse.
                                    column.AutoSizeMode = CInt(node.InnerText)
                                    If column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill Then
                                        column.MinimumWidth = 30
                                    End If
                                End If

                                node = xmlDoc.SelectSingleNode("Grid/" & column.Name & "/Width")
                                If Not node Is Nothing Then column.Width = CInt(node.InnerText)
                            End If
                        End If

                    Next

                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Carga_Grid")

        End Try

    End Sub

#Region "Grid"

    Private Sub grdFacturas_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles grdFacturas.CellEndEdit

        Try
            Dim sSQL As String = "UPDATE Envios_Mail_Pendientes SET "
            Dim sSet As String = ""

            If IsBlank(grdFacturas.CurrentRow.Cells("Email").Value) Then
                sSet = "EMail = NULL"
            Else
                sSet = "EMail = '" & Replace(grdFacturas.CurrentRow.Cells("Email").Value.ToString, "'", "''") & "'"
            End If

            If IsBlank(grdFacturas.CurrentRow.Cells("CC").Value) Then
                sSet = sSet & ", EMail_CC = NULL"
            Else
                sSet = sSet & ", EMail_CC = '" & Replace(grdFacturas.CurrentRow.Cells("CC").Value.ToString, "'", "''") & "'"
            End If

            If IsBlank(grdFacturas.CurrentRow.Cells("CCO").Value) Then
                sSet = sSet & ", EMail_CCO = NULL"
            Else
                sSet = sSet & ", EMail_CCO = '" & Replace(grdFacturas.CurrentRow.Cells("CCO").Value.ToString, "'", "''") & "' "
            End If

            sSQL = sSQL & sSet & " WHERE Objeto = '" & Replace(grdFacturas.CurrentRow.Cells("Objeto").Value.ToString, "'", "''") & "' AND IdDocObjeto = " & grdFacturas.CurrentRow.Cells("IdDocObjeto").Value.ToString
            If Not pAhora_Conexion.ExecuteSql(sSQL, Nothing) Then
                MsgBox("Error guardando email", MsgBoxStyle.Critical, "Error Mail")
                ' On failure only the grid cell is blanked. The table keeps whatever it held
                ' before.
                grdFacturas.CurrentRow.Cells("EMAIL").Value = ""
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error actualizando email")
        End Try

    End Sub

    ''' <summary>
    ''' Shows the errors for the entered row. These are the ones recorded for that document plus
    ''' those recorded for the whole object with IdDocObjeto = 0.
    ''' </summary>
    Private Sub grdFacturas_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles grdFacturas.RowEnter

        ' Grid de pedidos.
        Dim sModulo As String = ""
        Dim lIdDocObjeto As Integer
        Dim rsTemp As New DataTable
        Dim sErr As String = ""
        Dim sSQL As String = ""

        Try

            ' Si no puede hacerle focus el grid no sigue
            If Not grdFacturas.CanFocus Then Exit Sub

            lIdDocObjeto = grdFacturas.Rows(e.RowIndex).Cells("IdDocObjeto").Value
            sModulo = grdFacturas.Rows(e.RowIndex).Cells("Objeto").Value

            If Not IsBlank(sModulo) Then
                sSQL = "SELECT IdError as Error, Descrip AS Descripción, Numero AS Reintentos, Fecha_Hora AS 'Fecha y hora' FROM Envios_Mail_Pendientes_Errores WHERE Objeto ='" & Replace(sModulo, "'", "''") & "' AND (IdDocObjeto = 0 OR IdDocObjeto=" & lIdDocObjeto & ")"
            Else
                ' With no object, a filter of an empty object and -1 is used so the result still
                ' has the four aliased columns that the width settings below index by position.
                sSQL = "SELECT IdError as Error, Descrip AS Descripción, Numero AS Reintentos, Fecha_Hora AS 'Fecha y hora' FROM Envios_Mail_Pendientes_Errores WHERE Objeto ='' AND IdDocObjeto=-1"
            End If


            rsTemp = pAhora_Conexion.OpenDataTable(sSQL, sErr)

            grdErrores.DataSource = rsTemp
            ' Both the error and description columns get a 310-pixel width, and the description
            ' then fills the remaining space.
            grdErrores.Columns(0).Width = 310
            grdErrores.Columns(1).Width = 310
            grdErrores.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error grdFacturas_RowEnter")
        End Try


    End Sub
#End Region

    ' Enviamos correos
    Private Sub btnEnviar_Click(sender As Object, e As EventArgs) Handles btnEnviar.Click

        Dim Pro As New Procesos
        Dim sMsg As String = ""


        Try

            Dim lNumDocs As Integer

            ' With no server configured, the settings dialog is opened. If the server is still
            ' blank afterwards, Inicializa_Settings terminates the application.
            If IsBlank(pServer) Then
                MsgBox("No está configurada la conexión al servidor", MsgBoxStyle.Critical, "Error...")

                Dim form As New eFactura_Config
                form.ShowDialog()

                Call Inicializa_Settings()

            End If

            ' Sending runs only when at least one row is pending, and the grid is reloaded only in
            ' that case.
            lNumDocs = pAhora_Conexion.DameValorCampo("SELECT Count(1) FROM Envios_Mail_Pendientes", "")

            If lNumDocs > 0 Then

                ' Sends in this process, not through the service, marked as non-service and using
                ' the same credentials as the screen.
                Pro = New Procesos With
                {
                    .EsServicio = False,
                    .BBDD = pBBDD,
                    .Server = pServer,
                    .User = pUser,
                    .Password = pPassword
                }


                Cursor = Cursors.WaitCursor
                If Not Pro._MandaEmail Then
                    MsgBox("Error gestionando factura electrónica")
                End If
                Cursor = Cursors.Default

                ' Recargamos información
                Call CargaGrid()

            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error Load_Form")
        End Try


    End Sub

    ''' <summary>
    ''' Reloads the grid for the current FormDefecto without reloading the menu or settings.
    ''' </summary>
    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click

        Try

            Call CargaGrid()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error btnRefrescar_Click")
        End Try

    End Sub

    ' Acciones con el servicio
    Private Sub btnIniciar_Click(sender As Object, e As EventArgs) Handles btnIniciar.Click

        Try
            Dim lServicios() As ServiceController
            Dim sServicio As ServiceController
            Dim i As Integer
            Dim lServicioNoEncontrado As Boolean = True

            ' Unlike Load, this lookup has no fallback to the local machine, so an unreachable
            ' server ends in the catch.
            If Not IsBlank(pServidor_Servicio) Then
                lServicios = ServiceController.GetServices(pServidor_Servicio)
            Else
                lServicios = ServiceController.GetServices()
            End If


            For i = 0 To lServicios.Length - 1
                If lServicios(i).ServiceName = pNombre_Servicio Then

                    lServicioNoEncontrado = False
                    sServicio = lServicios(i)

                    ' Start only requests the change. Refresh updates the cached status, but the
                    ' display is switched to running right after Start returns, without reading
                    ' that status.
                    sServicio.Start()
                    sServicio.Refresh()

                    Application.DoEvents()

                    ' Each ImageList lookup returns a new image, so the current one is disposed as
                    ' it is replaced.
                    Icono.Image.Dispose()
                    Icono.Image = ImageList1.Images(1)
                    lbServicio.Text = "Servicio Funcionando"
                    btnDetener.Enabled = True
                    btnIniciar.Enabled = False
                    ' These states mirror Load's running case: only Detener is enabled and manual
                    ' sending is blocked.
                    btnEnviar.Enabled = False
                    MsgBox("Servicio iniciado", MsgBoxStyle.Information, "Servicio")

                    Exit For
                End If
            Next

            If lServicioNoEncontrado Then
                ' If no service matches the name, nothing is started or changed on screen.
                MsgBox("Servicio no encontrado", MsgBoxStyle.Critical, "Error")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error btnIniciar_Click")

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors btnIniciar_Click. It finds the service by name on the same machine, requests a stop
    ''' and switches the display to the stopped icon with index 0.
    ''' </summary>
    Private Sub btnDetener_Click(sender As Object, e As EventArgs) Handles btnDetener.Click
        Try
            Dim lServicios() As ServiceController
            Dim sServicio As ServiceController
            Dim i As Integer
            Dim lServicioNoEncontrado As Boolean = True

            If Not IsBlank(pServidor_Servicio) Then
                lServicios = ServiceController.GetServices(pServidor_Servicio)
            Else
                lServicios = ServiceController.GetServices()
            End If

            For i = 0 To lServicios.Length - 1
                If lServicios(i).ServiceName = pNombre_Servicio Then
                    lServicioNoEncontrado = False
                    sServicio = lServicios(i)

                    ' Stop throws if the service cannot be stopped, for example when it is already
                    ' stopped. The catch then reports it and leaves the display unchanged.
                    sServicio.Stop()
                    sServicio.Refresh()

                    Application.DoEvents()

                    Icono.Image.Dispose()
                    Icono.Image = ImageList1.Images(0)
                    lbServicio.Text = "Servicio Detenido"
                    btnDetener.Enabled = False
                    btnIniciar.Enabled = True
                    ' Manual sending becomes available again once the service is shown as stopped.
                    btnEnviar.Enabled = True
                    MsgBox("Servicio detenido", MsgBoxStyle.Information, "Servicio")
                    Exit For
                End If
            Next
            If lServicioNoEncontrado Then
                MsgBox("Servicio no encontrado", MsgBoxStyle.Critical, "Error")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error btnDetener_Click")

        End Try

    End Sub

End Class
