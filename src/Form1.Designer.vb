<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
    Friend WithEvents btn_actualizar As System.Windows.Forms.Button
    Friend WithEvents fbw_dirScript As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents fbw_dirSitio As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmb_PathV As System.Windows.Forms.ComboBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lbl As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmb_sitios As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtGrupoApps As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lbl_bd As System.Windows.Forms.Label
    Friend WithEvents chk_sys As System.Windows.Forms.CheckBox
    Friend WithEvents chk_bd As System.Windows.Forms.CheckBox

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.btn_actualizar = New System.Windows.Forms.Button()
        Me.fbw_dirScript = New System.Windows.Forms.FolderBrowserDialog()
        Me.fbw_dirSitio = New System.Windows.Forms.FolderBrowserDialog()
        Me.cmb_PathV = New System.Windows.Forms.ComboBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lbl = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmb_sitios = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtGrupoApps = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lbl_bd = New System.Windows.Forms.Label()
        Me.chk_sys = New System.Windows.Forms.CheckBox()
        Me.chk_bd = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btn_actualizar
        '
        Me.btn_actualizar.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btn_actualizar.Location = New System.Drawing.Point(171, 146)
        Me.btn_actualizar.Name = "btn_actualizar"
        Me.btn_actualizar.Size = New System.Drawing.Size(85, 23)
        Me.btn_actualizar.TabIndex = 2
        Me.btn_actualizar.Text = "Iniciar !"
        Me.btn_actualizar.UseVisualStyleBackColor = False
        '
        'cmb_PathV
        '
        Me.cmb_PathV.FormattingEnabled = True
        Me.cmb_PathV.Location = New System.Drawing.Point(135, 37)
        Me.cmb_PathV.Name = "cmb_PathV"
        Me.cmb_PathV.Size = New System.Drawing.Size(121, 21)
        Me.cmb_PathV.TabIndex = 3
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.White
        Me.ProgressBar1.Location = New System.Drawing.Point(5, 182)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(274, 12)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 5
        Me.ProgressBar1.Visible = False
        '
        'lbl
        '
        Me.lbl.AutoSize = True
        Me.lbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl.ForeColor = System.Drawing.Color.YellowGreen
        Me.lbl.Location = New System.Drawing.Point(10, 168)
        Me.lbl.Name = "lbl"
        Me.lbl.Size = New System.Drawing.Size(16, 13)
        Me.lbl.TabIndex = 6
        Me.lbl.Text = "..."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(100, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(30, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Sitio:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(67, 41)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Path Virtual:"
        '
        'cmb_sitios
        '
        Me.cmb_sitios.FormattingEnabled = True
        Me.cmb_sitios.Location = New System.Drawing.Point(135, 10)
        Me.cmb_sitios.Name = "cmb_sitios"
        Me.cmb_sitios.Size = New System.Drawing.Size(121, 21)
        Me.cmb_sitios.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(16, 68)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Grupo de Aplicaciones:"
        '
        'txtGrupoApps
        '
        Me.txtGrupoApps.Location = New System.Drawing.Point(135, 68)
        Me.txtGrupoApps.Name = "txtGrupoApps"
        Me.txtGrupoApps.Size = New System.Drawing.Size(121, 20)
        Me.txtGrupoApps.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(108, 93)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(25, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "BD:"
        '
        'lbl_bd
        '
        Me.lbl_bd.AutoSize = True
        Me.lbl_bd.ForeColor = System.Drawing.Color.White
        Me.lbl_bd.Location = New System.Drawing.Point(132, 93)
        Me.lbl_bd.Name = "lbl_bd"
        Me.lbl_bd.Size = New System.Drawing.Size(0, 13)
        Me.lbl_bd.TabIndex = 9
        '
        'chk_sys
        '
        Me.chk_sys.AutoSize = True
        Me.chk_sys.ForeColor = System.Drawing.Color.White
        Me.chk_sys.Location = New System.Drawing.Point(132, 109)
        Me.chk_sys.Name = "chk_sys"
        Me.chk_sys.Size = New System.Drawing.Size(168, 17)
        Me.chk_sys.TabIndex = 10
        Me.chk_sys.Text = "Backup solo carpetas básicas"
        Me.chk_sys.UseVisualStyleBackColor = True
        '
        'chk_bd
        '
        Me.chk_bd.AutoSize = True
        Me.chk_bd.ForeColor = System.Drawing.Color.White
        Me.chk_bd.Location = New System.Drawing.Point(132, 127)
        Me.chk_bd.Name = "chk_bd"
        Me.chk_bd.Size = New System.Drawing.Size(81, 17)
        Me.chk_bd.TabIndex = 11
        Me.chk_bd.Text = "Backup BD"
        Me.chk_bd.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(103, Byte), Integer), CType(CType(157, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(314, 196)
        Me.Controls.Add(Me.chk_bd)
        Me.Controls.Add(Me.chk_sys)
        Me.Controls.Add(Me.lbl_bd)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtGrupoApps)
        Me.Controls.Add(Me.lbl)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.cmb_sitios)
        Me.Controls.Add(Me.cmb_PathV)
        Me.Controls.Add(Me.btn_actualizar)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Actualización FENVOVEL (V1.8)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
