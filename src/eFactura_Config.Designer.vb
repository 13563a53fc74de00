<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class eFactura_Config
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(eFactura_Config))
        Me.cmdCerrar = New System.Windows.Forms.Button()
        Me.BtnAceptar = New System.Windows.Forms.Button()
        Me.TabMain = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupConfig = New System.Windows.Forms.GroupBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtFrecuencia = New System.Windows.Forms.TextBox()
        Me.lblFrecuencia = New System.Windows.Forms.Label()
        Me.GroupConn = New System.Windows.Forms.GroupBox()
        Me.cboDelegacion = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboEmpresa = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BotConectar = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPsw = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtUsuario = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtBD = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtServidor = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.grdFirmas = New System.Windows.Forms.DataGridView()
        Me.E = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.TabMain.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupConfig.SuspendLayout()
        Me.GroupConn.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.grdFirmas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCerrar
        '
        Me.cmdCerrar.Location = New System.Drawing.Point(478, 571)
        Me.cmdCerrar.Name = "cmdCerrar"
        Me.cmdCerrar.Size = New System.Drawing.Size(91, 25)
        Me.cmdCerrar.TabIndex = 34
        Me.cmdCerrar.Text = "Cerrar"
        Me.cmdCerrar.UseVisualStyleBackColor = True
        '
        'BtnAceptar
        '
        Me.BtnAceptar.Location = New System.Drawing.Point(381, 571)
        Me.BtnAceptar.Name = "BtnAceptar"
        Me.BtnAceptar.Size = New System.Drawing.Size(91, 25)
        Me.BtnAceptar.TabIndex = 31
        Me.BtnAceptar.Text = "Guardar"
        Me.BtnAceptar.UseVisualStyleBackColor = True
        '
        'TabMain
        '
        Me.TabMain.Controls.Add(Me.TabPage1)
        Me.TabMain.Controls.Add(Me.TabPage2)
        Me.TabMain.Location = New System.Drawing.Point(4, 12)
        Me.TabMain.Name = "TabMain"
        Me.TabMain.SelectedIndex = 0
        Me.TabMain.Size = New System.Drawing.Size(569, 553)
        Me.TabMain.TabIndex = 35
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupConfig)
        Me.TabPage1.Controls.Add(Me.GroupConn)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(561, 527)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Configuración"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupConfig
        '
        Me.GroupConfig.Controls.Add(Me.Label12)
        Me.GroupConfig.Controls.Add(Me.txtFrecuencia)
        Me.GroupConfig.Controls.Add(Me.lblFrecuencia)
        Me.GroupConfig.Location = New System.Drawing.Point(6, 235)
        Me.GroupConfig.Name = "GroupConfig"
        Me.GroupConfig.Size = New System.Drawing.Size(544, 286)
        Me.GroupConfig.TabIndex = 34
        Me.GroupConfig.TabStop = False
        Me.GroupConfig.Text = "Configuración:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(286, 26)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(0, 13)
        Me.Label12.TabIndex = 54
        Me.Label12.Tag = "Nº Fact. x Envio"
        '
        'txtFrecuencia
        '
        Me.txtFrecuencia.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFrecuencia.Location = New System.Drawing.Point(180, 16)
        Me.txtFrecuencia.Name = "txtFrecuencia"
        Me.txtFrecuencia.Size = New System.Drawing.Size(104, 20)
        Me.txtFrecuencia.TabIndex = 5
        '
        'lblFrecuencia
        '
        Me.lblFrecuencia.AutoSize = True
        Me.lblFrecuencia.Location = New System.Drawing.Point(20, 26)
        Me.lblFrecuencia.Name = "lblFrecuencia"
        Me.lblFrecuencia.Size = New System.Drawing.Size(114, 13)
        Me.lblFrecuencia.TabIndex = 37
        Me.lblFrecuencia.Text = "Frecuencia Timer (ms):"
        '
        'GroupConn
        '
        Me.GroupConn.Controls.Add(Me.cboDelegacion)
        Me.GroupConn.Controls.Add(Me.Label2)
        Me.GroupConn.Controls.Add(Me.cboEmpresa)
        Me.GroupConn.Controls.Add(Me.Label1)
        Me.GroupConn.Controls.Add(Me.BotConectar)
        Me.GroupConn.Controls.Add(Me.Label6)
        Me.GroupConn.Controls.Add(Me.txtPsw)
        Me.GroupConn.Controls.Add(Me.Label5)
        Me.GroupConn.Controls.Add(Me.txtUsuario)
        Me.GroupConn.Controls.Add(Me.Label4)
        Me.GroupConn.Controls.Add(Me.txtBD)
        Me.GroupConn.Controls.Add(Me.Label3)
        Me.GroupConn.Controls.Add(Me.txtServidor)
        Me.GroupConn.Location = New System.Drawing.Point(6, 11)
        Me.GroupConn.Name = "GroupConn"
        Me.GroupConn.Size = New System.Drawing.Size(544, 218)
        Me.GroupConn.TabIndex = 33
        Me.GroupConn.TabStop = False
        Me.GroupConn.Text = "Conexión ERP:"
        '
        'cboDelegacion
        '
        Me.cboDelegacion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDelegacion.FormattingEnabled = True
        Me.cboDelegacion.Location = New System.Drawing.Point(179, 180)
        Me.cboDelegacion.Name = "cboDelegacion"
        Me.cboDelegacion.Size = New System.Drawing.Size(348, 21)
        Me.cboDelegacion.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 183)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 13)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Delegación:"
        '
        'cboEmpresa
        '
        Me.cboEmpresa.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEmpresa.FormattingEnabled = True
        Me.cboEmpresa.Location = New System.Drawing.Point(179, 153)
        Me.cboEmpresa.Name = "cboEmpresa"
        Me.cboEmpresa.Size = New System.Drawing.Size(348, 21)
        Me.cboEmpresa.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 156)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 37
        Me.Label1.Text = "Empresa:"
        '
        'BotConectar
        '
        Me.BotConectar.Location = New System.Drawing.Point(437, 97)
        Me.BotConectar.Name = "BotConectar"
        Me.BotConectar.Size = New System.Drawing.Size(91, 21)
        Me.BotConectar.TabIndex = 4
        Me.BotConectar.TabStop = False
        Me.BotConectar.Text = "Conectar"
        Me.BotConectar.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(20, 104)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 13)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "Contraseña:"
        '
        'txtPsw
        '
        Me.txtPsw.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPsw.Location = New System.Drawing.Point(181, 97)
        Me.txtPsw.Name = "txtPsw"
        Me.txtPsw.Size = New System.Drawing.Size(250, 20)
        Me.txtPsw.TabIndex = 3
        Me.txtPsw.UseSystemPasswordChar = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(20, 78)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 13)
        Me.Label5.TabIndex = 33
        Me.Label5.Text = "Usuario:"
        '
        'txtUsuario
        '
        Me.txtUsuario.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUsuario.Location = New System.Drawing.Point(181, 71)
        Me.txtUsuario.Name = "txtUsuario"
        Me.txtUsuario.Size = New System.Drawing.Size(347, 20)
        Me.txtUsuario.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 52)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 13)
        Me.Label4.TabIndex = 31
        Me.Label4.Text = "Base de datos:"
        '
        'txtBD
        '
        Me.txtBD.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBD.Location = New System.Drawing.Point(181, 45)
        Me.txtBD.Name = "txtBD"
        Me.txtBD.Size = New System.Drawing.Size(347, 20)
        Me.txtBD.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Servidor:"
        '
        'txtServidor
        '
        Me.txtServidor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServidor.Location = New System.Drawing.Point(181, 19)
        Me.txtServidor.Name = "txtServidor"
        Me.txtServidor.Size = New System.Drawing.Size(347, 20)
        Me.txtServidor.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grdFirmas)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(561, 527)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Firma Empresas"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'grdFirmas
        '
        Me.grdFirmas.AllowUserToAddRows = False
        Me.grdFirmas.AllowUserToDeleteRows = False
        Me.grdFirmas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdFirmas.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.E})
        Me.grdFirmas.Location = New System.Drawing.Point(6, 6)
        Me.grdFirmas.Name = "grdFirmas"
        Me.grdFirmas.Size = New System.Drawing.Size(549, 320)
        Me.grdFirmas.TabIndex = 0
        '
        'E
        '
        Me.E.HeaderText = "Editar"
        Me.E.Name = "E"
        Me.E.Width = 50
        '
        'eFactura_Config
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 611)
        Me.Controls.Add(Me.TabMain)
        Me.Controls.Add(Me.cmdCerrar)
        Me.Controls.Add(Me.BtnAceptar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "eFactura_Config"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuración"
        Me.TabMain.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupConfig.ResumeLayout(False)
        Me.GroupConfig.PerformLayout()
        Me.GroupConn.ResumeLayout(False)
        Me.GroupConn.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grdFirmas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCerrar As System.Windows.Forms.Button
    Friend WithEvents BtnAceptar As System.Windows.Forms.Button
    Friend WithEvents TabMain As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupConn As System.Windows.Forms.GroupBox
    Friend WithEvents BotConectar As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPsw As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtUsuario As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtBD As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtServidor As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents grdFirmas As System.Windows.Forms.DataGridView
    Friend WithEvents E As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents GroupConfig As System.Windows.Forms.GroupBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtFrecuencia As System.Windows.Forms.TextBox
    Friend WithEvents lblFrecuencia As System.Windows.Forms.Label
    Friend WithEvents cboEmpresa As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboDelegacion As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
