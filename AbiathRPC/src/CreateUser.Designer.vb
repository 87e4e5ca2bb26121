<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CreateUser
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
        Me.TextUsername = New System.Windows.Forms.TextBox
        Me.CheckAdmin = New System.Windows.Forms.CheckBox
        Me.ButtonAdd = New System.Windows.Forms.Button
        Dim Label1 As System.Windows.Forms.Label
        Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'TextUsername
        '
        Me.TextUsername.Location = New System.Drawing.Point(73, 12)
        Me.TextUsername.Name = "TextUsername"
        Me.TextUsername.Size = New System.Drawing.Size(160, 20)
        Me.TextUsername.TabIndex = 0
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(12, 15)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(55, 13)
        Label1.TabIndex = 1
        Label1.Text = "Username"
        '
        'CheckAdmin
        '
        Me.CheckAdmin.AutoSize = True
        Me.CheckAdmin.Location = New System.Drawing.Point(15, 38)
        Me.CheckAdmin.Name = "CheckAdmin"
        Me.CheckAdmin.Size = New System.Drawing.Size(197, 17)
        Me.CheckAdmin.TabIndex = 2
        Me.CheckAdmin.Text = "Make the user a server administrator"
        Me.CheckAdmin.UseVisualStyleBackColor = True
        '
        'ButtonAdd
        '
        Me.ButtonAdd.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonAdd.Location = New System.Drawing.Point(158, 61)
        Me.ButtonAdd.Name = "ButtonAdd"
        Me.ButtonAdd.Size = New System.Drawing.Size(75, 23)
        Me.ButtonAdd.TabIndex = 3
        Me.ButtonAdd.Text = "Create"
        Me.ButtonAdd.UseVisualStyleBackColor = True
        '
        'CreateUser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(245, 96)
        Me.Controls.Add(Me.ButtonAdd)
        Me.Controls.Add(Me.CheckAdmin)
        Me.Controls.Add(Label1)
        Me.Controls.Add(Me.TextUsername)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CreateUser"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "New Account"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextUsername As System.Windows.Forms.TextBox
    Friend WithEvents CheckAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonAdd As System.Windows.Forms.Button
End Class
