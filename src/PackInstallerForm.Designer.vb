<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PackInstallerForm
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar utilizando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PackInstallerForm))
        Me.BtnSelectPack = New System.Windows.Forms.Button()
        Me.ComboSQL = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BtnSetup = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.Msg = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PackFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.DBCombo = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.BtnEncode = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtTimeOut = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.LblKey = New System.Windows.Forms.Label()
        Me.TxtKey = New System.Windows.Forms.TextBox()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.TxtTimeOut, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnSelectPack
        '
        Me.BtnSelectPack.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSelectPack.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnSelectPack.ForeColor = System.Drawing.Color.Navy
        Me.BtnSelectPack.Location = New System.Drawing.Point(3, 30)
        Me.BtnSelectPack.Name = "BtnSelectPack"
        Me.BtnSelectPack.Size = New System.Drawing.Size(403, 23)
        Me.BtnSelectPack.TabIndex = 5
        Me.BtnSelectPack.Text = "Seleccionar Fitxer..."
        Me.BtnSelectPack.UseVisualStyleBackColor = True
        '
        'ComboSQL
        '
        Me.ComboSQL.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboSQL.FormattingEnabled = True
        Me.ComboSQL.Location = New System.Drawing.Point(115, 58)
        Me.ComboSQL.Name = "ComboSQL"
        Me.ComboSQL.Size = New System.Drawing.Size(291, 21)
        Me.ComboSQL.TabIndex = 19
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.Gray
        Me.Label2.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(0, 58)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(109, 21)
        Me.Label2.TabIndex = 24
        Me.Label2.Text = "Edit SQL Server:"
        '
        'BtnSetup
        '
        Me.BtnSetup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSetup.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnSetup.Location = New System.Drawing.Point(3, 126)
        Me.BtnSetup.Name = "BtnSetup"
        Me.BtnSetup.Size = New System.Drawing.Size(403, 36)
        Me.BtnSetup.TabIndex = 28
        Me.BtnSetup.Text = "Configure Database"
        Me.BtnSetup.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProgressBar, Me.Msg})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 167)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(410, 22)
        Me.StatusStrip1.TabIndex = 31
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ProgressBar
        '
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(100, 16)
        Me.ProgressBar.Visible = False
        '
        'Msg
        '
        Me.Msg.Name = "Msg"
        Me.Msg.Size = New System.Drawing.Size(39, 17)
        Me.Msg.Text = "Ready"
        Me.Msg.Visible = False
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.Gray
        Me.Label1.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(3, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(403, 22)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Select the DB update file:"
        '
        'PackFileDialog
        '
        Me.PackFileDialog.Filter = "Pack File|*.7z"
        '
        'DBCombo
        '
        Me.DBCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DBCombo.FormattingEnabled = True
        Me.DBCombo.Location = New System.Drawing.Point(115, 85)
        Me.DBCombo.Name = "DBCombo"
        Me.DBCombo.Size = New System.Drawing.Size(291, 21)
        Me.DBCombo.TabIndex = 36
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(0, 85)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(109, 14)
        Me.Label3.TabIndex = 37
        Me.Label3.Text = "DB Name:"
        '
        'BtnEncode
        '
        Me.BtnEncode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnEncode.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnEncode.Location = New System.Drawing.Point(3, 84)
        Me.BtnEncode.Name = "BtnEncode"
        Me.BtnEncode.Size = New System.Drawing.Size(403, 36)
        Me.BtnEncode.TabIndex = 39
        Me.BtnEncode.Text = "Generate Key Files"
        Me.BtnEncode.UseVisualStyleBackColor = True
        Me.BtnEncode.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(0, 109)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 14)
        Me.Label4.TabIndex = 40
        Me.Label4.Text = "Time Out, sec:"
        '
        'TxtTimeOut
        '
        Me.TxtTimeOut.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtTimeOut.Location = New System.Drawing.Point(115, 107)
        Me.TxtTimeOut.Maximum = New Decimal(New Integer() {300, 0, 0, 0})
        Me.TxtTimeOut.Name = "TxtTimeOut"
        Me.TxtTimeOut.Size = New System.Drawing.Size(61, 21)
        Me.TxtTimeOut.TabIndex = 41
        Me.TxtTimeOut.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(182, 109)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(234, 14)
        Me.Label5.TabIndex = 42
        Me.Label5.Text = "( On CREATE, ALTERS, LARGE UPDATES)"
        '
        'LblKey
        '
        Me.LblKey.AutoSize = True
        Me.LblKey.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblKey.Location = New System.Drawing.Point(2, 152)
        Me.LblKey.Name = "LblKey"
        Me.LblKey.Size = New System.Drawing.Size(87, 14)
        Me.LblKey.TabIndex = 43
        Me.LblKey.Text = "Encrypt Key:"
        Me.LblKey.Visible = False
        '
        'TxtKey
        '
        Me.TxtKey.Location = New System.Drawing.Point(115, 150)
        Me.TxtKey.Name = "TxtKey"
        Me.TxtKey.Size = New System.Drawing.Size(291, 21)
        Me.TxtKey.TabIndex = 44
        Me.TxtKey.Visible = False
        '
        'PackInstallerForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(410, 189)
        Me.Controls.Add(Me.TxtKey)
        Me.Controls.Add(Me.LblKey)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TxtTimeOut)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.BtnEncode)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.DBCombo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnSelectPack)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ComboSQL)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.BtnSetup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PackInstallerForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " Apo System - Setup DB Wizard"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.TxtTimeOut, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnSelectPack As System.Windows.Forms.Button
    Friend WithEvents ComboSQL As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BtnSetup As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PackFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents DBCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents BtnEncode As System.Windows.Forms.Button
    Friend WithEvents ProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents Msg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TxtTimeOut As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents LblKey As System.Windows.Forms.Label
    Friend WithEvents TxtKey As System.Windows.Forms.TextBox
End Class
