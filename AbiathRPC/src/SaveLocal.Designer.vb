<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SaveLocal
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
        Me.TextFolder = New System.Windows.Forms.TextBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.TextGamemaps = New System.Windows.Forms.TextBox()
        Me.TextMaphead = New System.Windows.Forms.TextBox()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.LabelTileinfo = New System.Windows.Forms.Label()
        Me.TextTileinfo = New System.Windows.Forms.TextBox()
        Dim Label1 As System.Windows.Forms.Label
        Dim Label2 As System.Windows.Forms.Label
        Dim Label3 As System.Windows.Forms.Label
        Label1 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(12, 15)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(36, 13)
        Label1.TabIndex = 2
        Label1.Text = "Folder"
        '
        'Label2
        '
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(12, 41)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(61, 13)
        Label2.TabIndex = 4
        Label2.Text = "GameMaps"
        '
        'Label3
        '
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(187, 41)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(54, 13)
        Label3.TabIndex = 6
        Label3.Text = "MapHead"
        '
        'TextFolder
        '
        Me.TextFolder.Location = New System.Drawing.Point(79, 12)
        Me.TextFolder.Name = "TextFolder"
        Me.TextFolder.Size = New System.Drawing.Size(187, 20)
        Me.TextFolder.TabIndex = 0
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(272, 10)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(75, 23)
        Me.ButtonBrowse.TabIndex = 1
        Me.ButtonBrowse.Text = "Browse"
        Me.ButtonBrowse.UseVisualStyleBackColor = True
        '
        'TextGamemaps
        '
        Me.TextGamemaps.Location = New System.Drawing.Point(79, 38)
        Me.TextGamemaps.Name = "TextGamemaps"
        Me.TextGamemaps.Size = New System.Drawing.Size(100, 20)
        Me.TextGamemaps.TabIndex = 3
        '
        'TextMaphead
        '
        Me.TextMaphead.Location = New System.Drawing.Point(247, 38)
        Me.TextMaphead.Name = "TextMaphead"
        Me.TextMaphead.Size = New System.Drawing.Size(100, 20)
        Me.TextMaphead.TabIndex = 5
        '
        'ButtonSave
        '
        Me.ButtonSave.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonSave.Location = New System.Drawing.Point(272, 64)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(75, 23)
        Me.ButtonSave.TabIndex = 7
        Me.ButtonSave.Text = "Save"
        Me.ButtonSave.UseVisualStyleBackColor = True
        '
        'LabelTileinfo
        '
        Me.LabelTileinfo.AutoSize = True
        Me.LabelTileinfo.Location = New System.Drawing.Point(12, 67)
        Me.LabelTileinfo.Name = "LabelTileinfo"
        Me.LabelTileinfo.Size = New System.Drawing.Size(42, 13)
        Me.LabelTileinfo.TabIndex = 9
        Me.LabelTileinfo.Text = "TileInfo"
        '
        'TextTileinfo
        '
        Me.TextTileinfo.Location = New System.Drawing.Point(79, 64)
        Me.TextTileinfo.Name = "TextTileinfo"
        Me.TextTileinfo.Size = New System.Drawing.Size(100, 20)
        Me.TextTileinfo.TabIndex = 8
        '
        'SaveLocal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(359, 99)
        Me.Controls.Add(Me.LabelTileinfo)
        Me.Controls.Add(Me.TextTileinfo)
        Me.Controls.Add(Me.ButtonSave)
        Me.Controls.Add(Label3)
        Me.Controls.Add(Me.TextMaphead)
        Me.Controls.Add(Label2)
        Me.Controls.Add(Me.TextGamemaps)
        Me.Controls.Add(Label1)
        Me.Controls.Add(Me.ButtonBrowse)
        Me.Controls.Add(Me.TextFolder)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SaveLocal"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Download Levels"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextFolder As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents TextGamemaps As System.Windows.Forms.TextBox
    Friend WithEvents TextMaphead As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Friend WithEvents LabelTileinfo As System.Windows.Forms.Label
    Friend WithEvents TextTileinfo As System.Windows.Forms.TextBox
End Class
