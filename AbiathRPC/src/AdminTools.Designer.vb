<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdminTools
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LsvUsers = New System.Windows.Forms.ListView()
        Me.ChUsername = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ChHasPassword = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ChIsAdmin = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ButtonNewUser = New System.Windows.Forms.Button()
        Me.ButtonResetPassword = New System.Windows.Forms.Button()
        Me.ButtonDisablePassword = New System.Windows.Forms.Button()
        Me.ButtonAdminify = New System.Windows.Forms.Button()
        Me.ButtonDeleteUser = New System.Windows.Forms.Button()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LsvUsers
        '
        Me.LsvUsers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ChUsername, Me.ChHasPassword, Me.ChIsAdmin})
        Me.LsvUsers.FullRowSelect = True
        Me.LsvUsers.HideSelection = False
        Me.LsvUsers.Location = New System.Drawing.Point(12, 12)
        Me.LsvUsers.MultiSelect = False
        Me.LsvUsers.Name = "LsvUsers"
        Me.LsvUsers.Size = New System.Drawing.Size(220, 210)
        Me.LsvUsers.TabIndex = 0
        Me.LsvUsers.UseCompatibleStateImageBehavior = False
        Me.LsvUsers.View = System.Windows.Forms.View.Details
        '
        'ChUsername
        '
        Me.ChUsername.Text = "Username"
        Me.ChUsername.Width = 97
        '
        'ChHasPassword
        '
        Me.ChHasPassword.Text = "Password?"
        Me.ChHasPassword.Width = 67
        '
        'ChIsAdmin
        '
        Me.ChIsAdmin.Text = "Admin?"
        Me.ChIsAdmin.Width = 50
        '
        'ButtonNewUser
        '
        Me.ButtonNewUser.Location = New System.Drawing.Point(238, 12)
        Me.ButtonNewUser.Name = "ButtonNewUser"
        Me.ButtonNewUser.Size = New System.Drawing.Size(115, 23)
        Me.ButtonNewUser.TabIndex = 1
        Me.ButtonNewUser.Text = "New Account"
        Me.ButtonNewUser.UseVisualStyleBackColor = True
        '
        'ButtonResetPassword
        '
        Me.ButtonResetPassword.Location = New System.Drawing.Point(238, 41)
        Me.ButtonResetPassword.Name = "ButtonResetPassword"
        Me.ButtonResetPassword.Size = New System.Drawing.Size(115, 23)
        Me.ButtonResetPassword.TabIndex = 2
        Me.ButtonResetPassword.Text = "Set Password"
        Me.ButtonResetPassword.UseVisualStyleBackColor = True
        '
        'ButtonDisablePassword
        '
        Me.ButtonDisablePassword.Location = New System.Drawing.Point(238, 70)
        Me.ButtonDisablePassword.Name = "ButtonDisablePassword"
        Me.ButtonDisablePassword.Size = New System.Drawing.Size(115, 23)
        Me.ButtonDisablePassword.TabIndex = 3
        Me.ButtonDisablePassword.Text = "Disable Password"
        Me.ButtonDisablePassword.UseVisualStyleBackColor = True
        '
        'ButtonAdminify
        '
        Me.ButtonAdminify.Location = New System.Drawing.Point(238, 99)
        Me.ButtonAdminify.Name = "ButtonAdminify"
        Me.ButtonAdminify.Size = New System.Drawing.Size(115, 23)
        Me.ButtonAdminify.TabIndex = 4
        Me.ButtonAdminify.Text = "Promote/Demote"
        Me.ButtonAdminify.UseVisualStyleBackColor = True
        '
        'ButtonDeleteUser
        '
        Me.ButtonDeleteUser.Location = New System.Drawing.Point(238, 128)
        Me.ButtonDeleteUser.Name = "ButtonDeleteUser"
        Me.ButtonDeleteUser.Size = New System.Drawing.Size(115, 23)
        Me.ButtonDeleteUser.TabIndex = 5
        Me.ButtonDeleteUser.Text = "Delete Account"
        Me.ButtonDeleteUser.UseVisualStyleBackColor = True
        '
        'ButtonClose
        '
        Me.ButtonClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonClose.Location = New System.Drawing.Point(278, 199)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 23)
        Me.ButtonClose.TabIndex = 6
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'AdminTools
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(365, 234)
        Me.Controls.Add(Me.ButtonClose)
        Me.Controls.Add(Me.ButtonDeleteUser)
        Me.Controls.Add(Me.ButtonAdminify)
        Me.Controls.Add(Me.ButtonDisablePassword)
        Me.Controls.Add(Me.ButtonResetPassword)
        Me.Controls.Add(Me.ButtonNewUser)
        Me.Controls.Add(Me.LsvUsers)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AdminTools"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Administration Tools"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LsvUsers As System.Windows.Forms.ListView
    Friend WithEvents ChUsername As System.Windows.Forms.ColumnHeader
    Friend WithEvents ChHasPassword As System.Windows.Forms.ColumnHeader
    Friend WithEvents ChIsAdmin As System.Windows.Forms.ColumnHeader
    Friend WithEvents ButtonNewUser As System.Windows.Forms.Button
    Friend WithEvents ButtonResetPassword As System.Windows.Forms.Button
    Friend WithEvents ButtonDisablePassword As System.Windows.Forms.Button
    Friend WithEvents ButtonAdminify As System.Windows.Forms.Button
    Friend WithEvents ButtonDeleteUser As System.Windows.Forms.Button
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
End Class
