Imports SecureBlackbox.XML
Imports SecureBlackbox
Imports SecureBlackbox.Base
Imports System.Data.SqlClient
Imports SecureBlackbox.XMLSecurity

Public Class eFactura_Config

#Region "Inicializacion"

    Private pCn As AhoraConexion

    ''' <summary>
    ''' Set to True as soon as Aceptar is pressed, before the fields are checked, so it stays True
    ''' even when the save is rejected.
    ''' </summary>
    Private pAcepto As Boolean

#End Region

#Region "Metodos publicos"

    ''' <summary>
    ''' The Or evaluates all three fields, so a blank server, database or user is enough to refuse
    ''' the save; the password may be empty. If there is no connection yet, the Conectar handler
    ''' runs first to store the fields and connect, and then everything is saved.
    ''' </summary>
    Private Sub BtnAceptar_Click(sender As System.Object, e As System.EventArgs) Handles BtnAceptar.Click
        Try
            pAcepto = True
            If Not (txtServidor.Text = "" Or txtBD.Text = "" Or txtUsuario.Text = "") Then
                ' After this call pCn is never Nothing, because BotConectar assigns the new
                ' connection before it tests Conectar, so guardarConfig can query the parameter.
                If pCn Is Nothing Then BotConectar_Click(sender, e)
                guardarConfig()

            Else
                MsgBox("Debe establecer primero una conexión a la base de datos", MsgBoxStyle.Critical, "Error")
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
        End Try

    End Sub

    ''' <summary>
    ''' Called from the Load handler and again from BotConectar, so each Conectar click rereads the
    ''' stored settings and rebuilds the connection, grid and combos before showing the form.
    ''' </summary>
    Public Function Carga() As Boolean
        Try
            Inicializa_Settings()
            Me.Show()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
        End Try
    End Function

    ''' <summary>
    ''' Query errors come back through strError instead of as an exception, so they are rethrown
    ''' here to reach the message box. Widths are set by index for four columns; column 0 is the one
    ''' whose click opens the certificate selection in grdFirmas_CellClick.
    ''' </summary>
    Private Sub CargaGrid()
        Dim rs As New DataTable

        Dim strError As String = ""
        Try
            rs = pCn.OpenDataTable("SELECT IdEmpresa, Empresa, Certificado FROM vEmpresa_Certificados", strError)
            If strError <> "" Then Throw New Exception(strError)

            grdFirmas.DataSource = rs
            grdFirmas.Columns(0).Width = 50
            grdFirmas.Columns(1).Width = 70
            grdFirmas.Columns(2).Width = 160
            grdFirmas.Columns(3).Width = 210

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
        End Try
    End Sub

    Private Sub guardarConfig()
        Try
            General.GuardaValorNodo("Server", txtServidor.Text)
            General.GuardaValorNodo("BBDD", txtBD.Text)
            General.GuardaValorNodo("User", txtUsuario.Text)
            General.GuardaValorNodo("Password", txtPsw.Text)
            ' A blank frequency is stored as "0" so that the saved value is always present.
            If txtFrecuencia.Text <> "" Then General.GuardaValorNodo("Frecuencia", txtFrecuencia.Text) Else General.GuardaValorNodo("Frecuencia", "0")

            General.GuardaValorNodo("IdEmpresa", CStr(cboEmpresa.SelectedValue))
            General.GuardaValorNodo("IdDelegacion", CStr(cboDelegacion.SelectedValue))
            '@14-02-2023
            'Agrego chequeo de parametro de ERP
            '-----------------------
            If pCn.DameValorParametro("ENVIO_CORREO_AUTOMATICO") <> "ON" Then
                ' All values are already stored when this warning appears. The check only informs
                ' the user and reads the ERP parameter through the current connection.
                MsgBox("AVISO: el parámetro ENVIO_CORREO_AUTOMATICO no está activado. No se podrán enviar los documentos.", MsgBoxStyle.Exclamation, "AVISO")
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
        End Try
    End Sub

    Private Sub eFactura_Config_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Carga()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
            Exit Sub
        End Try
    End Sub

    Private Sub cmdCerrar_Click(sender As System.Object, e As System.EventArgs) Handles cmdCerrar.Click
        Try
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
            Exit Sub
        End Try
    End Sub


    Private Sub grdFirmas_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdFirmas.CellClick
        Try
            If e.ColumnIndex = 0 Then
                Dim form As New Seleccion_Firma
                ' The row's IdEmpresa is read by column name, not by position. The grid is
                ' reloaded afterwards so that a certificate chosen in the selection form is shown.
                form.Carga(pCn, CInt(grdFirmas.CurrentRow.Cells("IdEmpresa").Value))
                Call CargaGrid()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
            Exit Sub
        End Try
    End Sub

#End Region

#Region "Metodos privados"
    ''' <summary>
    ''' Reconnects only when a database name is stored, closing the previous connection first. A
    ''' successful connection fills the grid and then the combos, in that order; a failed one leaves
    ''' pCn as Nothing.
    ''' </summary>
    Public Sub Inicializa_Settings()
        Dim strError As String = ""
        Try
            txtBD.Text = General.DameValorNodo("BBDD")
            txtServidor.Text = General.DameValorNodo("Server")
            txtUsuario.Text = General.DameValorNodo("User")
            txtPsw.Text = General.DameValorNodo("Password")

            If Not General.IsBlank(txtBD.Text) Then
                If pCn IsNot Nothing Then pCn.Desconectar(strError)
                pCn = New AhoraConexion(txtServidor.Text, txtBD.Text, txtUsuario.Text, txtPsw.Text)
                If pCn.Conectar(strError) Then
                    CargaGrid()
                    CargaCombos()
                Else
                    ' Not connected: Aceptar connects again, and tells why it fails.
                    pCn = Nothing
                End If

                ' Read only inside the database check, so with no stored database the frequency
                ' box keeps its current text.
                txtFrecuencia.Text = General.DameValorNodo("Frecuencia")

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
        End Try
    End Sub

    ''' <summary>
    ''' Both lists put a -1 "all" row first through a UNION. Example: a stored IdEmpresa of 3 loads
    ''' -1 plus the delegations WHERE IdEmpresa = 3, while -1 loads only the "all delegations" row.
    ''' Assigning DataSource and ValueMember also raises cboEmpresa_SelectedValueChanged, which
    ''' builds the same delegation list.
    ''' </summary>
    Private Sub CargaCombos()
        Try
            cboEmpresa.DataSource = pCn.OpenDataTable("SELECT -1 Id,'Todas las empresas' Descrip " &
                                                      "UNION Select IdEmpresa,Nombre FROM Empresa")

            cboEmpresa.ValueMember = "Id"
            cboEmpresa.DisplayMember = "Descrip"
            ' CInt of a blank stored value throws, so on a first run the error is reported under
            ' "CargaCombo" and the delegation combo is not filled.
            cboEmpresa.SelectedValue = CInt(General.DameValorNodo("IdEmpresa"))

            Dim rsDelegacion As DataTable = Nothing

            If CInt(cboEmpresa.SelectedValue) = -1 Then
                rsDelegacion = pCn.OpenDataTable("SELECT -1 Id,'Todas las delegaciones' Descrip")
            Else
                rsDelegacion = pCn.OpenDataTable("SELECT -1 Id,'Todas las delegaciones' Descrip " &
                                             "UNION Select IdDelegacion,Nombre FROM Delegaciones " &
                                             "WHERE IdEmpresa = " & CInt(cboEmpresa.SelectedValue))
            End If

            cboDelegacion.DataSource = rsDelegacion
            cboDelegacion.ValueMember = "Id"
            cboDelegacion.DisplayMember = "Descrip"
            ' Restores the stored delegation only after the list for the selected company is
            ' bound.
            cboDelegacion.SelectedValue = CInt(General.DameValorNodo("IdDelegacion"))

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "CargaCombo")
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Stores the four connection fields and then calls Carga, which connects with them. A second
    ''' connection is then made only to report the result to the user; unlike Aceptar, it needs just
    ''' the server to be filled in.
    ''' </summary>
    Private Sub BotConectar_Click(sender As Object, e As EventArgs) Handles BotConectar.Click
        Call General.GuardaValorNodo("Server", txtServidor.Text)
        Call General.GuardaValorNodo("BBDD", txtBD.Text)
        Call General.GuardaValorNodo("User", txtUsuario.Text)
        Call General.GuardaValorNodo("Password", txtPsw.Text)
        Me.Carga()
        Dim strError As String = ""
        Try
            If Not General.IsBlank(txtServidor.Text) Then
                If pCn IsNot Nothing Then pCn.Desconectar(strError)
                ' The old connection is closed and replaced before Conectar is tested, so a failed
                ' attempt still leaves this object in pCn.
                pCn = New AhoraConexion(txtServidor.Text, txtBD.Text, txtUsuario.Text, txtPsw.Text)
                If Not pCn.Conectar(strError) Then
                    MsgBox(strError, MsgBoxStyle.Critical, "Conexión")
                Else
                    MsgBox("Conexión realizada con éxito", MsgBoxStyle.Information, "Conexión")
                End If
            Else
                MsgBox("Debe de rellenar los datos", MsgBoxStyle.Critical, "Error conectar")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error configuración")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the delegation list whenever the company changes, using the same rule as
    ''' CargaCombos, and then tries to reselect the stored delegation.
    ''' </summary>
    Private Sub cboEmpresa_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboEmpresa.SelectedValueChanged
        Try
            Dim rsDelegacion As DataTable = Nothing

            If Not (cboEmpresa.SelectedValue Is Nothing) Then
                ' While DataSource is bound but ValueMember is not yet set, SelectedValue is the
                ' row object rather than the Id. This type check skips those intermediate events,
                ' so the queries run only with a real company id.
                If cboEmpresa.SelectedValue.GetType().Equals(GetType(Integer)) Then

                    If CInt(cboEmpresa.SelectedValue) = -1 Then
                        rsDelegacion = pCn.OpenDataTable("SELECT -1 Id,'Todas las delegaciones' Descrip")
                    Else
                        rsDelegacion = pCn.OpenDataTable("SELECT -1 Id,'Todas las delegaciones' Descrip " &
                                                         "UNION Select IdDelegacion,Nombre FROM Delegaciones " &
                                                         "WHERE IdEmpresa = " & CInt(cboEmpresa.SelectedValue))
                    End If

                    cboDelegacion.DataSource = rsDelegacion
                    cboDelegacion.ValueMember = "Id"
                    cboDelegacion.DisplayMember = "Descrip"
                    cboDelegacion.SelectedValue = CInt(General.DameValorNodo("IdDelegacion"))
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "cboEmpresa_SelectedValueChanged")
        End Try
    End Sub

#End Region


End Class
