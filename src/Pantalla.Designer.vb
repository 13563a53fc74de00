<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Pantalla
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Pantalla))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblServicio = New System.Windows.Forms.Label()
        Me.grdFacturas = New System.Windows.Forms.DataGridView()
        Me.mnu_Main = New System.Windows.Forms.MenuStrip()
        Me.mnu_eFactura = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Configuracion = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnRefrescar = New System.Windows.Forms.Button()
        Me.btnIniciar = New System.Windows.Forms.Button()
        Me.btnDetener = New System.Windows.Forms.Button()
        Me.btnEnviar = New System.Windows.Forms.Button()
        Me.lbServicio = New System.Windows.Forms.Label()
        Me.Icono = New System.Windows.Forms.PictureBox()
        Me.grdErrores = New System.Windows.Forms.DataGridView()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblModulo = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.grdFacturas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnu_Main.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.Icono, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdErrores, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "edit16.ico")
        Me.ImageList1.Images.SetKeyName(1, "edit16.ico")
        Me.ImageList1.Images.SetKeyName(2, "close15.ico")
        '
        'lblServicio
        '
        Me.lblServicio.AutoSize = True
        Me.lblServicio.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServicio.Location = New System.Drawing.Point(77, 25)
        Me.lblServicio.Name = "lblServicio"
        Me.lblServicio.Size = New System.Drawing.Size(0, 25)
        Me.lblServicio.TabIndex = 1
        '
        'grdFacturas
        '
        Me.grdFacturas.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdFacturas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdFacturas.Location = New System.Drawing.Point(0, 91)
        Me.grdFacturas.Name = "grdFacturas"
        Me.grdFacturas.Size = New System.Drawing.Size(1004, 297)
        Me.grdFacturas.TabIndex = 4
        '
        'mnu_Main
        '
        Me.mnu_Main.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_eFactura})
        Me.mnu_Main.Location = New System.Drawing.Point(0, 0)
        Me.mnu_Main.Name = "mnu_Main"
        Me.mnu_Main.Size = New System.Drawing.Size(1004, 24)
        Me.mnu_Main.TabIndex = 8
        Me.mnu_Main.Text = "mnu_Main"
        '
        'mnu_eFactura
        '
        Me.mnu_eFactura.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_Configuracion})
        Me.mnu_eFactura.Name = "mnu_eFactura"
        Me.mnu_eFactura.Size = New System.Drawing.Size(64, 20)
        Me.mnu_eFactura.Text = "eFactura"
        '
        'mnu_Configuracion
        '
        Me.mnu_Configuracion.Name = "mnu_Configuracion"
        Me.mnu_Configuracion.Size = New System.Drawing.Size(150, 22)
        Me.mnu_Configuracion.Text = "Configuración"
        '
        'Panel1
        '
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Panel1.Controls.Add(Me.btnRefrescar)
        Me.Panel1.Controls.Add(Me.btnIniciar)
        Me.Panel1.Controls.Add(Me.btnDetener)
        Me.Panel1.Controls.Add(Me.btnEnviar)
        Me.Panel1.Controls.Add(Me.lbServicio)
        Me.Panel1.Controls.Add(Me.Icono)
        Me.Panel1.Location = New System.Drawing.Point(36, 541)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(932, 51)
        Me.Panel1.TabIndex = 11
        '
        'btnRefrescar
        '
        Me.btnRefrescar.Location = New System.Drawing.Point(627, 14)
        Me.btnRefrescar.Name = "btnRefrescar"
        Me.btnRefrescar.Size = New System.Drawing.Size(146, 26)
        Me.btnRefrescar.TabIndex = 16
        Me.btnRefrescar.Text = "Refrescar"
        Me.btnRefrescar.UseVisualStyleBackColor = True
        '
        'btnIniciar
        '
        Me.btnIniciar.Location = New System.Drawing.Point(323, 14)
        Me.btnIniciar.Name = "btnIniciar"
        Me.btnIniciar.Size = New System.Drawing.Size(146, 26)
        Me.btnIniciar.TabIndex = 15
        Me.btnIniciar.Text = "Iniciar Servicio"
        Me.btnIniciar.UseVisualStyleBackColor = True
        '
        'btnDetener
        '
        Me.btnDetener.Location = New System.Drawing.Point(475, 14)
        Me.btnDetener.Name = "btnDetener"
        Me.btnDetener.Size = New System.Drawing.Size(146, 26)
        Me.btnDetener.TabIndex = 14
        Me.btnDetener.Text = "Detener Servicio"
        Me.btnDetener.UseVisualStyleBackColor = True
        '
        'btnEnviar
        '
        Me.btnEnviar.Location = New System.Drawing.Point(779, 15)
        Me.btnEnviar.Name = "btnEnviar"
        Me.btnEnviar.Size = New System.Drawing.Size(146, 26)
        Me.btnEnviar.TabIndex = 13
        Me.btnEnviar.Text = "Enviar"
        Me.btnEnviar.UseVisualStyleBackColor = True
        '
        'lbServicio
        '
        Me.lbServicio.AutoSize = True
        Me.lbServicio.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbServicio.Location = New System.Drawing.Point(46, 14)
        Me.lbServicio.Name = "lbServicio"
        Me.lbServicio.Size = New System.Drawing.Size(156, 24)
        Me.lbServicio.TabIndex = 12
        Me.lbServicio.Text = "Servicio detenido"
        '
        'Icono
        '
        Me.Icono.Location = New System.Drawing.Point(12, 11)
        Me.Icono.Name = "Icono"
        Me.Icono.Size = New System.Drawing.Size(28, 27)
        Me.Icono.TabIndex = 11
        Me.Icono.TabStop = False
        '
        'grdErrores
        '
        Me.grdErrores.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdErrores.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdErrores.Location = New System.Drawing.Point(0, 394)
        Me.grdErrores.Name = "grdErrores"
        Me.grdErrores.Size = New System.Drawing.Size(1004, 141)
        Me.grdErrores.TabIndex = 12
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.Controls.Add(Me.lblModulo)
        Me.Panel2.Controls.Add(Me.PictureBox1)
        Me.Panel2.Location = New System.Drawing.Point(0, 27)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1004, 58)
        Me.Panel2.TabIndex = 13
        '
        'lblModulo
        '
        Me.lblModulo.AutoSize = True
        Me.lblModulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModulo.Location = New System.Drawing.Point(69, 21)
        Me.lblModulo.Name = "lblModulo"
        Me.lblModulo.Size = New System.Drawing.Size(64, 24)
        Me.lblModulo.TabIndex = 13
        Me.lblModulo.Text = "Todos"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(3, 2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(60, 53)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Pantalla
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1004, 591)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.grdErrores)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.grdFacturas)
        Me.Controls.Add(Me.lblServicio)
        Me.Controls.Add(Me.mnu_Main)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnu_Main
        Me.Name = "Pantalla"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Servicio eFacturas"
        CType(Me.grdFacturas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnu_Main.ResumeLayout(False)
        Me.mnu_Main.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.Icono, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdErrores, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents lblServicio As System.Windows.Forms.Label
    Friend WithEvents grdFacturas As System.Windows.Forms.DataGridView
    Friend WithEvents mnu_Main As System.Windows.Forms.MenuStrip
    Friend WithEvents mnu_eFactura As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_Configuracion As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnRefrescar As System.Windows.Forms.Button
    Friend WithEvents btnIniciar As System.Windows.Forms.Button
    Friend WithEvents btnDetener As System.Windows.Forms.Button
    Friend WithEvents btnEnviar As System.Windows.Forms.Button
    Friend WithEvents lbServicio As System.Windows.Forms.Label
    Friend WithEvents Icono As System.Windows.Forms.PictureBox
    Friend WithEvents grdErrores As System.Windows.Forms.DataGridView
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblModulo As System.Windows.Forms.Label
End Class
