Imports System.ServiceProcess

''' <summary>The main window, shown as the program starts it.</summary>
Public Class PantallaTests
    Inherits Entorno

    ''' <summary>
    ''' Shows the window non-modally and pumps messages once, so that its load code runs before any
    ''' assertion.
    ''' </summary>
    Private Function Abre() As Pantalla
        Dim oPantalla As New Pantalla
        oPantalla.Show()
        Application.DoEvents()
        Return oPantalla
    End Function

    ''' <summary>
    ''' The module names are the item texts of the "Ver" menu.
    ''' </summary>
    Private Shared Function Modulos(aPantalla As Pantalla) As String()
        Dim oVer = aPantalla.mnu_Main.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Ver")
        Return CType(oVer, ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray()
    End Function

    Private Shared Function Filas(aRejilla As DataGridView) As DataRow()
        Return CType(aRejilla.DataSource, DataTable).Rows.Cast(Of DataRow)().ToArray()
    End Function

    ''' <summary>
    ''' On start only the enabled modules are listed, because ALBARANES is disabled. FormDefecto
    ''' from Entorno selects FACTURAS, the grid holds that module's pending rows, and the service
    ''' file says Stopped.
    ''' </summary>
    <Fact>
    Sub Arranca_con_los_modulos_la_rejilla_del_modulo_y_el_servicio_detenido()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            Assert.Empty(oDialogos.Mensajes)
            Assert.Equal({"Facturas", "Pedidos"}, Modulos(oPantalla))
            Assert.Equal("Facturas", oPantalla.lblModulo.Text)
            Assert.Equal({101, 102}, Filas(oPantalla.grdFacturas).Select(Function(r) CInt(r("IdDocObjeto"))))
            ' The width, visibility, ReadOnly and AutoSizeMode values come from the XML stored in
            ' the FACTURAS configuration row, where AutoSizeMode 16 is the Fill value.
            ' MinimumWidth does not appear in that XML.
            With oPantalla.grdFacturas.Columns
                Assert.Equal(200, .Item("Email").Width)
                Assert.False(.Item("IdDocObjeto").Visible)
                Assert.True(.Item("Descrip").ReadOnly)
                Assert.Equal(DataGridViewAutoSizeColumnMode.Fill, .Item("Descrip").AutoSizeMode)
                Assert.Equal(30, .Item("Descrip").MinimumWidth)
            End With
            Assert.Equal("Servicio Detenido", oPantalla.lbServicio.Text)
            Assert.True(oPantalla.btnIniciar.Enabled)
            Assert.False(oPantalla.btnDetener.Enabled)
        End Using
    End Sub

    <Fact>
    Sub La_fila_elegida_muestra_sus_errores_y_los_del_modulo()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            ' Row 1 is document 102.
            oPantalla.grdFacturas.CurrentCell = oPantalla.grdFacturas.Rows(1).Cells("Objeto")
            ' DoEvents lets the selection handler fill the error grid before it is read.
            Application.DoEvents()
            Assert.Equal({"Error", "Descripción", "Reintentos", "Fecha y hora"}, oPantalla.grdErrores.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.Name))
            ' The error grid shows row 102's own error and the module-wide one with IdDocObjeto 0,
            ' but not the error of document 101. The rows are sorted because their order from the
            ' query is not fixed.
            Assert.Equal({"Módulo sin plantilla", "Otro"}, Filas(oPantalla.grdErrores).Select(Function(r) r("Descripción").ToString()).OrderBy(Function(s) s))
        End Using
    End Sub

    <Fact>
    Sub Sin_el_envio_automatico_o_sin_conexion_avisa()
        ' The value OFF triggers the same warning as a missing row does in ConfigTests.
        Valor("UPDATE Lornevan_Configuracion SET Valor = 'OFF' WHERE Parametro = @p0", "ENVIO_CORREO_AUTOMATICO")
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            Assert.Contains(oDialogos.Mensajes, Function(m) m.StartsWith("AVISO: AVISO: el parámetro ENVIO_CORREO_AUTOMATICO no está activado"))
        End Using

        ' With a wrong saved password the window reports the connection error and binds no data to
        ' the grid.
        General.GuardaValorNodo("Password", "otra")
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            Assert.Contains(oDialogos.Mensajes, Function(m) m.StartsWith("Error: Error conectando a base de datos: Access denied"))
            Assert.Null(oPantalla.grdFacturas.DataSource)
        End Using
    End Sub

    <Fact>
    Sub Elegir_un_modulo_lo_guarda_y_carga_su_rejilla()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            Dim oVer = CType(oPantalla.mnu_Main.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Ver"), ToolStripMenuItem)
            oVer.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Pedidos").PerformClick()
            ' What the next start reads.
            Dim oSiguiente As New My.MySettings
            ComoElPrograma(oSiguiente)
            Assert.Equal("PEDIDOS", oSiguiente.FormDefecto)
            Assert.Equal("Pedidos", oPantalla.lblModulo.Text)
            ' After the switch the grid shows only the PEDIDOS row.
            Assert.Equal({201}, Filas(oPantalla.grdFacturas).Select(Function(r) CInt(r("IdDocObjeto"))))
        End Using
    End Sub

    <Fact>
    Sub Editar_una_direccion_guarda_las_tres()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            With oPantalla.grdFacturas
                .CurrentCell = .Rows(1).Cells("CC")
                .BeginEdit(True)
                ' The text is set directly on the editing control, and EndEdit commits the row.
                .EditingControl.Text = ""
                .EndEdit()
            End With
            Assert.Empty(oDialogos.Mensajes)
            ' The whole row is saved: EMail keeps its value, and the emptied CC becomes NULL in
            ' the database.
            Assert.Equal("dos@example.com", Valor("SELECT EMail FROM Envios_Mail_Pendientes WHERE IdDocObjeto = @p0", 102))
            Assert.IsType(Of DBNull)(Valor("SELECT EMail_CC FROM Envios_Mail_Pendientes WHERE IdDocObjeto = @p0", 102))
        End Using
    End Sub

    <Fact>
    Sub Enviar_manda_los_pendientes_y_recarga()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            oPantalla.btnEnviar.PerformClick()
            Assert.Empty(oDialogos.Mensajes)
            ' Sending removes every pending row, reloads the grid so it is empty, and shows no
            ' message.
            Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM Envios_Mail_Pendientes")))
            Assert.Empty(Filas(oPantalla.grdFacturas))
        End Using
    End Sub

    <Fact>
    Sub Refrescar_recarga_la_rejilla()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            ' The row is inserted after the window loaded, so it appears only once Refrescar
            ' reloads the grid, which gives 3 rows.
            Valor("INSERT INTO Envios_Mail_Pendientes (Objeto, IdDocObjeto, Descrip) VALUES (@p0, @p1, @p2)", "FACTURAS", 103, "Factura 103")
            oPantalla.btnRefrescar.PerformClick()
            Assert.Equal(3, Filas(oPantalla.grdFacturas).Length)
        End Using
    End Sub

    <Fact>
    Sub Iniciar_y_Detener_cambian_el_servicio()
        Dim sServicio As String = General.DameValorNodo("ServiceName")
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            ' Started elsewhere since the window loaded: the service refuses, and the icon stays.
            File.WriteAllText(ServiceController.Fichero, sServicio & "=Running")
            oPantalla.btnIniciar.PerformClick()
            ' The icon keeps an image from ImageList1, so its size matches the list's.
            Assert.Equal(oPantalla.ImageList1.ImageSize, oPantalla.Icono.Image.Size)

            File.WriteAllText(ServiceController.Fichero, sServicio & "=Stopped")
            oPantalla.btnIniciar.PerformClick()
            Assert.Equal(ServiceControllerStatus.Running, ServiceController.GetServices().Single().Status)
            Assert.Equal("Servicio Funcionando", oPantalla.lbServicio.Text)
            Assert.False(oPantalla.btnEnviar.Enabled)

            File.WriteAllText(ServiceController.Fichero, sServicio & "=Stopped")
            oPantalla.btnDetener.PerformClick()
            Assert.Equal(oPantalla.ImageList1.ImageSize, oPantalla.Icono.Image.Size)

            File.WriteAllText(ServiceController.Fichero, sServicio & "=Running")
            oPantalla.btnDetener.PerformClick()
            Assert.Equal(ServiceControllerStatus.Stopped, ServiceController.GetServices().Single().Status)
            Assert.Equal("Servicio Detenido", oPantalla.lbServicio.Text)
            Assert.True(oPantalla.btnEnviar.Enabled)
            ' The failures come first in each pair, and their captions name the click handler that
            ' caught them.
            Assert.Equal({"Error btnIniciar_Click: Cannot start service " & sServicio & " on computer '.'.", "Servicio: Servicio iniciado",
                          "Error btnDetener_Click: Cannot stop " & sServicio & " service on computer '.'.", "Servicio: Servicio detenido"}, oDialogos.Mensajes)
        End Using
    End Sub

    <Fact>
    Sub Un_servicio_no_registrado_oculta_sus_botones()
        ' Only another service is registered, so the configured one is not found. Its buttons are
        ' hidden and Enviar stays enabled.
        File.WriteAllText(ServiceController.Fichero, "OtroServicio=Running")
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            Assert.False(oPantalla.btnIniciar.Visible)
            Assert.False(oPantalla.btnDetener.Visible)
            Assert.True(oPantalla.btnEnviar.Enabled)
        End Using
    End Sub

    <Fact>
    Sub Un_servidor_de_servicio_inalcanzable_usa_el_de_esta_maquina()
        ' An unreachable service host gives a single error, and the window then reads the service
        ' on this machine, so the local file's "Stopped" is shown.
        Valor("UPDATE Lornevan_Configuracion SET Valor = @p0 WHERE Parametro = @p1", "otra-maquina", "SERVIDOR_SERVICIO")
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            Assert.Equal({"Error: Error accediendo al servidor de servicio especificado - no se utilizará el servicio"}, oDialogos.Mensajes)
            Assert.Equal("Servicio Detenido", oPantalla.lbServicio.Text)
        End Using
    End Sub

    <Fact>
    Sub Configuracion_abre_el_dialogo_y_luego_recarga_el_menu()
        Using oDialogos As New Dialogos, oPantalla As Pantalla = Abre()
            ' The dialog is opened modally. While it is open, PEDIDOS is disabled behind it, and
            ' the menu rebuilt after it closes therefore lists only Facturas.
            oDialogos.Accion = Sub(f)
                                   Valor("UPDATE eFactura_Objetos_Configuracion SET Habilitado = 0 WHERE Objeto = @p0", "PEDIDOS")
                                   f.Close()
                               End Sub
            oPantalla.mnu_Configuracion.PerformClick()
            Assert.Equal({"Facturas"}, Modulos(oPantalla))
        End Using
    End Sub
End Class
