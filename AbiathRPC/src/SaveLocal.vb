''' <summary>
''' When loaded, the dialog sets the folder to the current directory and picks the first file whose
''' name starts with "GAMEMAPS." (case-insensitive). It shows that name upper-cased and builds the
''' MAPHEAD and TILEINFO names from its extension as found, so gamemaps.ck4 gives GAMEMAPS.CK4 and
''' MAPHEAD.ck4. With no match it uses the .RPC names. Browse opens a folder picker at the current
''' folder text.
''' </summary>
Public Class SaveLocal

    Private Sub SaveLocal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextFolder.Text = My.Computer.FileSystem.CurrentDirectory
        Dim AllFiles = IO.Directory.GetFiles(My.Computer.FileSystem.CurrentDirectory).Select(Function(p As String) IO.Path.GetFileName(p)).ToList()
        Dim GotGameMaps = False
        For Each File In AllFiles
            If File.StartsWith("GAMEMAPS.", StringComparison.InvariantCultureIgnoreCase) Then
                TextGamemaps.Text = UCase(File)
                TextMaphead.Text = "MAPHEAD" & IO.Path.GetExtension(File)
                TextTileinfo.Text = "TILEINFO" & IO.Path.GetExtension(File)
                GotGameMaps = True
                Exit For
            End If
        Next
        If Not GotGameMaps Then
            TextGamemaps.Text = "GAMEMAPS.RPC"
            TextMaphead.Text = "MAPHEAD.RPC"
            TextTileinfo.Text = "TILEINFO.RPC"
        End If
    End Sub

    Private Sub ButtonBrowse_Click(sender As Object, e As EventArgs) Handles ButtonBrowse.Click
        Using Dialog As New FolderBrowserDialog()
            Dialog.SelectedPath = TextFolder.Text
            If Dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                TextFolder.Text = Dialog.SelectedPath
            End If
        End Using
    End Sub
End Class
