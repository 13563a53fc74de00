''' <summary>The configuration dialog, and the certificate dialog that it opens.</summary>
Public Class ConfigTests
    Inherits Entorno

    ''' <summary>
    ''' Shows the form non-modally and pumps messages once, so that its load handlers have run
    ''' before the caller asserts anything.
    ''' </summary>
    Private Shared Function Abre() As eFactura_Config
        Dim oConfig As New eFactura_Config
        oConfig.Show()
        Application.DoEvents()
        Return oConfig
    End Function

    ''' <summary>
    ''' The combo is bound to a DataTable, so each item is a DataRowView and the text is read from
    ''' its "Descrip" column.
    ''' </summary>
    Private Shared Function Textos(aCombo As ComboBox) As String()
        Return aCombo.Items.Cast(Of DataRowView)().Select(Function(r) r("Descrip").ToString()).ToArray()
    End Function

    <Fact>
    Sub Abre_con_lo_guardado_y_Guardar_lo_conserva()
        General.GuardaValorNodo("IdEmpresa", "1")
        General.GuardaValorNodo("IdDelegacion", "2")
        Using oDialogos As New Dialogos, oConfig As eFactura_Config = Abre()
            Assert.Equal("127.0.0.1,14330", oConfig.txtServidor.Text)
            Assert.Equal({"Todas las empresas", "Empresa Uno", "Empresa Dos"}, Textos(oConfig.cboEmpresa))
            Assert.Equal(1, oConfig.cboEmpresa.SelectedValue)
            Assert.Equal(2, oConfig.cboDelegacion.SelectedValue)
            ' The signatures grid lists only the real companies, without the -1 "all companies"
            ' row that the company combo adds.
            Assert.Equal({"Empresa Uno", "Empresa Dos"}, CType(oConfig.grdFirmas.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r("Empresa").ToString()))

            oConfig.txtFrecuencia.Text = "60"
            oConfig.BtnAceptar.PerformClick()
            Assert.Empty(oDialogos.Mensajes)
        End Using
        Assert.Equal({"60", "1", "2"}, {General.DameValorNodo("Frecuencia"), General.DameValorNodo("IdEmpresa"), General.DameValorNodo("IdDelegacion")})
    End Sub

    <Fact>
    Sub Guardar_avisa_sin_el_envio_automatico()
        ' Without this parameter row, Aceptar warns. The caption "AVISO" and a text that itself
        ' starts with "AVISO:" give the doubled prefix.
        Valor("DELETE FROM Lornevan_Configuracion WHERE Parametro = @p0", "ENVIO_CORREO_AUTOMATICO")
        Using oDialogos As New Dialogos, oConfig As eFactura_Config = Abre()
            oConfig.BtnAceptar.PerformClick()
            Assert.Equal({"AVISO: AVISO: el parámetro ENVIO_CORREO_AUTOMATICO no está activado. No se podrán enviar los documentos."}, oDialogos.Mensajes)
        End Using
    End Sub

    <Fact>
    Sub Conectar_guarda_la_conexion_y_la_prueba()
        Using oDialogos As New Dialogos, oConfig As eFactura_Config = Abre()
            oConfig.txtPsw.Text = "otra"
            ' Conectar writes the password to the config before it tries to connect, so the wrong
            ' value is kept even though the attempt fails.
            oConfig.BotConectar.PerformClick()
            Assert.Equal("otra", General.DameValorNodo("Password"))
            Assert.StartsWith("Conexión: Access denied", oDialogos.Mensajes.Single())

            oConfig.txtPsw.Text = "efactura"
            oConfig.BotConectar.PerformClick()
            ' Last is used because the failure message from the first click is still in the list.
            Assert.Equal("Conexión: Conexión realizada con éxito", oDialogos.Mensajes.Last())
        End Using
    End Sub

    <Fact>
    Sub Elegir_una_empresa_carga_sus_delegaciones()
        Using oDialogos As New Dialogos, oConfig As eFactura_Config = Abre()
            ' Setting SelectedValue reloads the delegation combo: company 2 has only "Sur", plus
            ' the "all delegations" row.
            oConfig.cboEmpresa.SelectedValue = 2
            Assert.Equal({"Todas las delegaciones", "Sur"}, Textos(oConfig.cboDelegacion))
        End Using
    End Sub

    <Fact>
    Sub Editar_abre_el_certificado_de_la_empresa_y_luego_recarga()
        Using oDialogos As New Dialogos, oConfig As eFactura_Config = Abre()
            Dim sEmpresa As String = Nothing
            ' Accion runs inside the modal certificate dialog. It records which company the dialog
            ' was opened for, changes that company's certificate behind the dialog, and then
            ' closes it.
            oDialogos.Accion = Sub(f)
                                   sEmpresa = CType(f, Seleccion_Firma).txtEmpresa.Text
                                   Valor("UPDATE Empresa SET Certificado = @p0 WHERE IdEmpresa = @p1", "Nueva", 2)
                                   CType(f, Seleccion_Firma).cmdCerrar.PerformClick()
                               End Sub
            oConfig.grdFirmas.CurrentCell = oConfig.grdFirmas.Rows(1).Cells(0)
            ' The handler is private, so it is called by reflection with the arguments of a click
            ' on column 0 of row 1, which is company 2.
            Llama(oConfig, "grdFirmas_CellClick", oConfig.grdFirmas, New DataGridViewCellEventArgs(0, 1))
            Assert.Equal("Empresa Dos", sEmpresa)
            ' The new value shows that the grid is reloaded after the dialog closes.
            Assert.Equal("Nueva", CType(oConfig.grdFirmas.DataSource, DataTable).Rows(1)("Certificado"))
        End Using
    End Sub
End Class
