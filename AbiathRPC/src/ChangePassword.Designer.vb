<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChangePassword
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
        Me.LabelTop = New System.Windows.Forms.Label
        Me.LabelBottom = New System.Windows.Forms.Label
        Me.TextOldPass = New System.Windows.Forms.TextBox
        Me.TextNewPass = New System.Windows.Forms.TextBox
        Me.CheckShowPass = New System.Windows.Forms.CheckBox
        Me.ButtonChange = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LabelTop
        '
        Me.LabelTop.AutoSize = True
        Me.LabelTop.Location = New System.Drawing.Point(12, 15)
        Me.LabelTop.Name = "LabelTop"
        Me.LabelTop.Size = New System.Drawing.Size(41, 13)
        Me.LabelTop.TabIndex = 1
        Me.LabelTop.Text = "Current"
        '
        'LabelBottom
        '
        Me.LabelBottom.AutoSize = True
        Me.LabelBottom.Location = New System.Drawing.Point(12, 41)
        Me.LabelBottom.Name = "LabelBottom"
        Me.LabelBottom.Size = New System.Drawing.Size(29, 13)
        Me.LabelBottom.TabIndex = 4
        Me.LabelBottom.Text = "New"
        '
        'TextOldPass
        '
        Me.TextOldPass.Location = New System.Drawing.Point(59, 12)
        Me.TextOldPass.Name = "TextOldPass"
        Me.TextOldPass.Size = New System.Drawing.Size(186, 20)
        Me.TextOldPass.TabIndex = 0
        Me.TextOldPass.UseSystemPasswordChar = True
        '
        'TextNewPass
        '
        Me.TextNewPass.Location = New System.Drawing.Point(59, 38)
        Me.TextNewPass.Name = "TextNewPass"
        Me.TextNewPass.Size = New System.Drawing.Size(127, 20)
        Me.TextNewPass.TabIndex = 2
        Me.TextNewPass.UseSystemPasswordChar = True
        '
        'CheckShowPass
        '
        Me.CheckShowPass.AutoSize = True
        Me.CheckShowPass.Location = New System.Drawing.Point(192, 41)
        Me.CheckShowPass.Name = "CheckShowPass"
        Me.CheckShowPass.Size = New System.Drawing.Size(53, 17)
        Me.CheckShowPass.TabIndex = 3
        Me.CheckShowPass.Text = "Show"
        Me.CheckShowPass.UseVisualStyleBackColor = True
        '
        'ButtonChange
        '
        Me.ButtonChange.Location = New System.Drawing.Point(170, 64)
        Me.ButtonChange.Name = "ButtonChange"
        Me.ButtonChange.Size = New System.Drawing.Size(75, 23)
        Me.ButtonChange.TabIndex = 5
        Me.ButtonChange.Text = "Change"
        Me.ButtonChange.UseVisualStyleBackColor = True
        '
        'ChangePassword
        '
        Me.AcceptButton = Me.ButtonChange
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(257, 99)
        Me.Controls.Add(Me.ButtonChange)
        Me.Controls.Add(Me.LabelBottom)
        Me.Controls.Add(Me.CheckShowPass)
        Me.Controls.Add(Me.TextNewPass)
        Me.Controls.Add(Me.LabelTop)
        Me.Controls.Add(Me.TextOldPass)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChangePassword"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Change Password"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextOldPass As System.Windows.Forms.TextBox
    Friend WithEvents TextNewPass As System.Windows.Forms.TextBox
    Friend WithEvents CheckShowPass As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonChange As System.Windows.Forms.Button
    Friend WithEvents LabelTop As System.Windows.Forms.Label
    Friend WithEvents LabelBottom As System.Windows.Forms.Label
End Class
