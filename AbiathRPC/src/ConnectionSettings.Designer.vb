<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionSettings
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
        Me.TextServerAddress = New System.Windows.Forms.TextBox()
        Me.LabelAddress = New System.Windows.Forms.Label()
        Me.LabelPort = New System.Windows.Forms.Label()
        Me.NumPort = New System.Windows.Forms.NumericUpDown()
        Me.GroupAuth = New System.Windows.Forms.GroupBox()
        Me.LabelPassword = New System.Windows.Forms.Label()
        Me.TextPassword = New System.Windows.Forms.TextBox()
        Me.LabelUsername = New System.Windows.Forms.Label()
        Me.TextUsername = New System.Windows.Forms.TextBox()
        Me.CheckPassword = New System.Windows.Forms.CheckBox()
        Me.ButtonGo = New System.Windows.Forms.Button()
        CType(Me.NumPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupAuth.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextServerAddress
        '
        Me.TextServerAddress.Location = New System.Drawing.Point(63, 12)
        Me.TextServerAddress.Name = "TextServerAddress"
        Me.TextServerAddress.Size = New System.Drawing.Size(150, 20)
        Me.TextServerAddress.TabIndex = 0
        '
        'LabelAddress
        '
        Me.LabelAddress.AutoSize = True
        Me.LabelAddress.Location = New System.Drawing.Point(12, 15)
        Me.LabelAddress.Name = "LabelAddress"
        Me.LabelAddress.Size = New System.Drawing.Size(45, 13)
        Me.LabelAddress.TabIndex = 1
        Me.LabelAddress.Text = "Address"
        '
        'LabelPort
        '
        Me.LabelPort.AutoSize = True
        Me.LabelPort.Location = New System.Drawing.Point(219, 15)
        Me.LabelPort.Name = "LabelPort"
        Me.LabelPort.Size = New System.Drawing.Size(26, 13)
        Me.LabelPort.TabIndex = 2
        Me.LabelPort.Text = "Port"
        '
        'NumPort
        '
        Me.NumPort.Location = New System.Drawing.Point(251, 12)
        Me.NumPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.NumPort.Name = "NumPort"
        Me.NumPort.Size = New System.Drawing.Size(73, 20)
        Me.NumPort.TabIndex = 3
        Me.NumPort.Value = New Decimal(New Integer() {3150, 0, 0, 0})
        '
        'GroupAuth
        '
        Me.GroupAuth.Controls.Add(Me.LabelPassword)
        Me.GroupAuth.Controls.Add(Me.TextPassword)
        Me.GroupAuth.Controls.Add(Me.LabelUsername)
        Me.GroupAuth.Controls.Add(Me.TextUsername)
        Me.GroupAuth.Controls.Add(Me.CheckPassword)
        Me.GroupAuth.Location = New System.Drawing.Point(12, 38)
        Me.GroupAuth.Name = "GroupAuth"
        Me.GroupAuth.Size = New System.Drawing.Size(312, 68)
        Me.GroupAuth.TabIndex = 4
        Me.GroupAuth.TabStop = False
        Me.GroupAuth.Text = "Authentication"
        '
        'LabelPassword
        '
        Me.LabelPassword.AutoSize = True
        Me.LabelPassword.Location = New System.Drawing.Point(158, 45)
        Me.LabelPassword.Name = "LabelPassword"
        Me.LabelPassword.Size = New System.Drawing.Size(53, 13)
        Me.LabelPassword.TabIndex = 4
        Me.LabelPassword.Text = "Password"
        '
        'TextPassword
        '
        Me.TextPassword.Enabled = False
        Me.TextPassword.Location = New System.Drawing.Point(217, 42)
        Me.TextPassword.Name = "TextPassword"
        Me.TextPassword.Size = New System.Drawing.Size(89, 20)
        Me.TextPassword.TabIndex = 3
        Me.TextPassword.UseSystemPasswordChar = True
        '
        'LabelUsername
        '
        Me.LabelUsername.AutoSize = True
        Me.LabelUsername.Location = New System.Drawing.Point(6, 45)
        Me.LabelUsername.Name = "LabelUsername"
        Me.LabelUsername.Size = New System.Drawing.Size(55, 13)
        Me.LabelUsername.TabIndex = 2
        Me.LabelUsername.Text = "Username"
        '
        'TextUsername
        '
        Me.TextUsername.Enabled = False
        Me.TextUsername.Location = New System.Drawing.Point(67, 42)
        Me.TextUsername.Name = "TextUsername"
        Me.TextUsername.Size = New System.Drawing.Size(85, 20)
        Me.TextUsername.TabIndex = 1
        '
        'CheckPassword
        '
        Me.CheckPassword.AutoSize = True
        Me.CheckPassword.Location = New System.Drawing.Point(6, 19)
        Me.CheckPassword.Name = "CheckPassword"
        Me.CheckPassword.Size = New System.Drawing.Size(240, 17)
        Me.CheckPassword.TabIndex = 0
        Me.CheckPassword.Text = "Use username/password instead of VeriMaps"
        Me.CheckPassword.UseVisualStyleBackColor = True
        '
        'ButtonGo
        '
        Me.ButtonGo.Location = New System.Drawing.Point(249, 112)
        Me.ButtonGo.Name = "ButtonGo"
        Me.ButtonGo.Size = New System.Drawing.Size(75, 23)
        Me.ButtonGo.TabIndex = 5
        Me.ButtonGo.Text = "Connect"
        Me.ButtonGo.UseVisualStyleBackColor = True
        '
        'ConnectionSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(336, 147)
        Me.Controls.Add(Me.ButtonGo)
        Me.Controls.Add(Me.GroupAuth)
        Me.Controls.Add(Me.NumPort)
        Me.Controls.Add(Me.LabelPort)
        Me.Controls.Add(Me.LabelAddress)
        Me.Controls.Add(Me.TextServerAddress)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConnectionSettings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connect AbiathRPC"
        CType(Me.NumPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupAuth.ResumeLayout(False)
        Me.GroupAuth.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextServerAddress As System.Windows.Forms.TextBox
    Friend WithEvents LabelAddress As System.Windows.Forms.Label
    Friend WithEvents LabelPort As System.Windows.Forms.Label
    Friend WithEvents NumPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupAuth As System.Windows.Forms.GroupBox
    Friend WithEvents LabelPassword As System.Windows.Forms.Label
    Friend WithEvents TextPassword As System.Windows.Forms.TextBox
    Friend WithEvents LabelUsername As System.Windows.Forms.Label
    Friend WithEvents TextUsername As System.Windows.Forms.TextBox
    Friend WithEvents CheckPassword As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonGo As System.Windows.Forms.Button
End Class
