<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Seleccion_Firma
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Seleccion_Firma))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.grdFirmas = New System.Windows.Forms.DataGridView()
        Me.Caducidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Firma = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtEmpresa = New System.Windows.Forms.TextBox()
        Me.cmdCerrar = New System.Windows.Forms.Button()
        Me.CmdAsignar = New System.Windows.Forms.Button()
        Me.btnBorrar = New System.Windows.Forms.Button()
        CType(Me.grdFirmas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "EMPRESA"
        '
        'grdFirmas
        '
        Me.grdFirmas.AllowUserToAddRows = False
        Me.grdFirmas.AllowUserToDeleteRows = False
        Me.grdFirmas.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdFirmas.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdFirmas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdFirmas.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Caducidad, Me.Firma})
        Me.grdFirmas.Location = New System.Drawing.Point(12, 56)
        Me.grdFirmas.Name = "grdFirmas"
        Me.grdFirmas.Size = New System.Drawing.Size(558, 195)
        Me.grdFirmas.TabIndex = 16
        '
        'Caducidad
        '
        Me.Caducidad.HeaderText = "F. Caducidad"
        Me.Caducidad.Name = "Caducidad"
        Me.Caducidad.ReadOnly = True
        '
        'Firma
        '
        Me.Firma.HeaderText = "Firma"
        Me.Firma.Name = "Firma"
        Me.Firma.ReadOnly = True
        '
        'txtEmpresa
        '
        Me.txtEmpresa.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtEmpresa.Enabled = False
        Me.txtEmpresa.Location = New System.Drawing.Point(93, 16)
        Me.txtEmpresa.Name = "txtEmpresa"
        Me.txtEmpresa.Size = New System.Drawing.Size(399, 20)
        Me.txtEmpresa.TabIndex = 17
        '
        'cmdCerrar
        '
        Me.cmdCerrar.Location = New System.Drawing.Point(473, 257)
        Me.cmdCerrar.Name = "cmdCerrar"
        Me.cmdCerrar.Size = New System.Drawing.Size(97, 26)
        Me.cmdCerrar.TabIndex = 18
        Me.cmdCerrar.Text = "Cerrar"
        Me.cmdCerrar.UseVisualStyleBackColor = True
        '
        'CmdAsignar
        '
        Me.CmdAsignar.Location = New System.Drawing.Point(362, 257)
        Me.CmdAsignar.Name = "CmdAsignar"
        Me.CmdAsignar.Size = New System.Drawing.Size(105, 26)
        Me.CmdAsignar.TabIndex = 19
        Me.CmdAsignar.Text = "Vincular"
        Me.CmdAsignar.UseVisualStyleBackColor = True
        '
        'btnBorrar
        '
        Me.btnBorrar.Location = New System.Drawing.Point(240, 257)
        Me.btnBorrar.Name = "btnBorrar"
        Me.btnBorrar.Size = New System.Drawing.Size(111, 25)
        Me.btnBorrar.TabIndex = 20
        Me.btnBorrar.Text = "Desvincular"
        Me.btnBorrar.UseVisualStyleBackColor = True
        '
        'Seleccion_Firma
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(582, 291)
        Me.Controls.Add(Me.btnBorrar)
        Me.Controls.Add(Me.CmdAsignar)
        Me.Controls.Add(Me.cmdCerrar)
        Me.Controls.Add(Me.txtEmpresa)
        Me.Controls.Add(Me.grdFirmas)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Seleccion_Firma"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Seleccion Firma"
        CType(Me.grdFirmas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents grdFirmas As System.Windows.Forms.DataGridView
    Friend WithEvents txtEmpresa As System.Windows.Forms.TextBox
    Friend WithEvents cmdCerrar As System.Windows.Forms.Button
    Friend WithEvents CmdAsignar As System.Windows.Forms.Button
    Friend WithEvents Caducidad As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Firma As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnBorrar As System.Windows.Forms.Button
End Class
