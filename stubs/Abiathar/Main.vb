' Stand-in for the level editor (the host program), which can't be had here: a plain window that
' loads an extension assembly, raises the editor's events to it, keeps the shared state that
' extensions read, shows the current level, and makes the plain edits an extension watches.
Imports Abiathar.Interop

Public Class Main
    Inherits Form

    Public Shared Instance As Main
    Public Shared Levels As INextGenLevelSet
    Public Shared TileInfo As GalaxyTiles
    Public Shared CurLevelID As Byte
    Public Shared LevelViewStates As New Dictionary(Of Byte, LevelViewState)
    Public Shared TileCache As Dictionary(Of UShort, Bitmap)() = {New Dictionary(Of UShort, Bitmap), New Dictionary(Of UShort, Bitmap)}
    Public Shared UndoStack As New Stack(Of IUndoableAction)
    Public Shared Graphics As AbiatharGraphics
    Public Shared Deps As AbiatharDependencyFile
    Public Shared ChangesMade As Boolean
    Public Shared VeriMapsCert As VeriMapsCertificate
    Public Shared WireupStateWrapper As IAbiatharState
    Public Shared State As New AbiatharState
    Public Shared Extensions As New List(Of IAbiatharExtension)

    Friend WithEvents LabelLevelName As New ToolStripStatusLabel("No level set open")
    Friend WithEvents ListLevels As New ListBox With {.Dock = DockStyle.Left, .Width = 160}
    Friend WithEvents View As New PictureBox With {.Dock = DockStyle.Fill}
    Friend ComboPlane As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend TextTile As New ToolStripTextBox With {.Text = "1"}
    Private ExtensionsMenu As ToolStripMenuItem
    Private UpdatingList As Boolean

    Sub New()
        Instance = Me
        Text = "Abiathar"
        Size = New Size(800, 560)
        Dim Strip As New MenuStrip
        ExtensionsMenu = Item("Extensions", "Extensions", Nothing)
        ' Save, Reload, Reconfigure and the Extensions item have no click handler in this stub, so
        ' they do nothing unless an extension attaches one through the menu strip it is handed.
        ' The editor's own Save menu item writes out the level set.
        Strip.Items.Add(New ToolStripMenuItem("File", Nothing, ExtensionsMenu, Item("Save", "Save", Nothing),
            Item("Close", "Close", Sub() CloseLevelSet()), Item("Reload", "Reload", Nothing), Item("Reconfig", "Reconfigure", Nothing), Item("Exit", "Exit", Sub() Close())))
        ' Undo and Redo have no click handler in this stub. Nothing here pops UndoStack, so pushed
        ' actions are never undone or redone, unlike in the editor.
        Strip.Items.Add(New ToolStripMenuItem("Edit", Nothing, Item("Undo", "Undo", Nothing), Item("Redo", "Redo", Nothing),
            Item("Delete", "Delete Level", Sub() DeleteCurrentLevel()), Item("AddLevel", "Add Level", Sub() AddLevel()),
            Item("FillPlane", "Fill Plane", Sub() FillPlane(CByte(ComboPlane.SelectedIndex), CUShort(TextTile.Text))),
            Item("ToggleSolid", "Toggle Tile Top Solidity", Sub() ToggleTileTop(CUShort(TextTile.Text)))))
        Dim Tools As New ToolStripMenuItem("Tools")
        For Each ToolName In {"TimeMachine", "InfoplaneOverride", "ColorMappings", "AudioFiles", "SongMappings", "Patches", "VeriMapsSignature", "HighSpeedMode", "WritePatches"}
            Tools.DropDownItems.Add(Item(ToolName, ToolName, Nothing))
        Next
        Strip.Items.Add(Tools)
        ComboPlane.Items.AddRange({"Plane 0", "Plane 1", "Plane 2"})
        ComboPlane.SelectedIndex = 0
        Dim Bar As New ToolStrip(New ToolStripLabel("Click the level to set:"), ComboPlane, New ToolStripLabel("Tile"), TextTile)
        Dim Status As New StatusStrip
        Status.Items.Add(LabelLevelName)
        Controls.AddRange({View, ListLevels, Bar, Strip, Status})
        MainMenuStrip = Strip
    End Sub

    Private Shared Function Item(Name As String, Text As String, Handler As Action) As ToolStripMenuItem
        Dim Result As New ToolStripMenuItem(Text) With {.Name = Name & "ToolStripMenuItem"}
        If Handler IsNot Nothing Then AddHandler Result.Click, Sub() Handler()
        Return Result
    End Function

#Region "Extensions"
    ''' <summary>Loads the extensions in an assembly and raises the start-up events to them.</summary>
    Public Sub LoadExtensionAssembly(Path As String)
        For Each T In Assembly.LoadFrom(Path).GetTypes().Where(Function(x) GetType(IAbiatharExtensionServer).IsAssignableFrom(x))
            Dim Server = DirectCast(Activator.CreateInstance(T), IAbiatharExtensionServer)
            For Each Extension In Server.LoadExtensions()
                Try
                    RaiseBusEvent(New AbiatharExtensionsLoadedEvent With {.State = State}, Extension)
                    Extensions.Add(Extension)
                Catch Ex As Exception
                    Server.ExtensionLoadFail(Extension, Ex)
                End Try
            Next
        Next
        RaiseBusEvent(New AbiatharSetupMenuStripEvent With {.MenuStrip = MainMenuStrip})
        For Each Extension In Extensions
            Dim Meta = Extension.Metadata
            Dim Entry As New ToolStripMenuItem(Meta.Name & " " & Meta.Version & " by " & Meta.Author, Meta.Logo) With {.ToolTipText = Meta.Description & vbCrLf & Meta.LongDescription}
            Dim Measure As New ToolStripMenuItem()
            Entry.DropDownItems.Add(Measure)
            AddHandler Entry.DropDownOpening, Sub() Measure.Text = "Measurement " & Meta.Name & ": " & Convert.ToString(Meta.Measurements(Meta.Name))
            ExtensionsMenu.DropDownItems.Add(Entry)
        Next
    End Sub

    ''' <summary>Calls each extension method marked for this event's type.</summary>
    Public Sub RaiseBusEvent(EventData As Object, Optional OnlyTo As IAbiatharExtension = Nothing)
        For Each Extension In If(OnlyTo Is Nothing, Extensions, {OnlyTo}.ToList)
            For Each Method In Extension.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim Params = Method.GetParameters()
                If Method.IsDefined(GetType(AbiatharEventBusAttribute), True) AndAlso Params.Length = 1 AndAlso Params(0).ParameterType Is EventData.GetType() Then
                    Method.Invoke(Extension, {EventData})
                End If
            Next
        Next
    End Sub

    Private Sub Main_FormClosing(Sender As Object, E As FormClosingEventArgs) Handles Me.FormClosing
        RaiseBusEvent(New AbiatharClosingEvent)
        If ChangesMade AndAlso MsgBox("Discard the unsaved changes?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then E.Cancel = True
    End Sub
#End Region

#Region "Level set"
    ''' <summary>
    ''' This stub ignores the path and reads nothing. It only keeps the file object, so Deps holds
    ''' whatever the caller built.
    ''' </summary>
    Public Sub OpenDepsFile(File As AbiatharDependencyFile, Path As String)
        Deps = File
    End Sub

    Private Sub CloseLevelSet()
        Levels = Nothing
        LevelViewStates.Clear()
        UpdateLevelsList()
        UpdateLevelLabel()
        Repaint(True, False, False)
    End Sub

    Public Sub UpdateLevelsList()
        UpdatingList = True
        ListLevels.Items.Clear()
        If Levels IsNot Nothing Then
            For Each Pair In Levels.Levels.OrderBy(Function(kv) kv.Key)
                ListLevels.Items.Add(Pair.Key & ": " & Pair.Value.Name)
                If Pair.Key = CurLevelID Then ListLevels.SelectedIndex = ListLevels.Items.Count - 1
            Next
        End If
        UpdatingList = False
    End Sub

    Public Sub UpdateLevelLabel()
        If Levels Is Nothing Then
            LabelLevelName.Text = "No level set open"
        ElseIf Levels.Levels.ContainsKey(CurLevelID) Then
            LabelLevelName.Text = "Level " & CurLevelID & ": " & Levels.Levels(CurLevelID).Name
        Else
            LabelLevelName.Text = "No level"
        End If
    End Sub

    Private Sub ListLevels_SelectedIndexChanged(Sender As Object, E As EventArgs) Handles ListLevels.SelectedIndexChanged
        If Not UpdatingList AndAlso ListLevels.SelectedItem IsNot Nothing Then SetCurLevel(CByte(ListLevels.SelectedItem.ToString.Split(":"c)(0)))
    End Sub

    ''' <summary>Shows a level, first making its view state, whose render planes the extensions add.</summary>
    Public Sub SetCurLevel(ID As Byte)
        CurLevelID = ID
        If Levels.Levels.ContainsKey(ID) AndAlso Not LevelViewStates.ContainsKey(ID) Then
            Dim Init As New AbiatharLevelViewStateInitializeEvent
            RaiseBusEvent(Init)
            LevelViewStates(ID) = New LevelViewState With {.Planes = Init.Planes}
            For Each Plane In Init.Planes
                Plane.SetStateAccessor(State)
                Plane.SetRenderLevel(New LevelWrapper(Levels.Levels(ID)))
            Next
        End If
        UpdateLevelsList()
        UpdateLevelLabel()
        Repaint(True, False, False)
    End Sub

    Public Sub InsertLevel(Level As GalaxyLevel, Position As Byte, Overwrite As Boolean)
        If Not Overwrite AndAlso Levels.Levels.ContainsKey(Position) Then Throw New InvalidOperationException("Level slot in use")
        Levels.Levels(Position) = Level
        LevelViewStates.Remove(Position)
    End Sub

    ''' <summary>Removes a level; a user's deletion marks changes made, an extension's need not.</summary>
    Public Sub DeleteLevel(ID As Byte, MarkChanged As Boolean)
        Levels.Levels.Remove(ID)
        LevelViewStates.Remove(ID)
        If MarkChanged Then ChangeMade()
    End Sub

    ''' <summary>
    ''' This stub ignores all three flags. Each call just invalidates the picture box so that
    ''' View_Paint redraws the whole level; nothing is resized and there is no overlay to refresh.
    ''' </summary>
    Public Sub Repaint(Level As Boolean, Resize As Boolean, Overlays As Boolean)
        View.Invalidate()
    End Sub
#End Region

#Region "Editing"
    ''' <summary>Tells the state the extensions wired up, as the editor does after each edit.</summary>
    Private Sub ChangeMade()
        Call If(WireupStateWrapper, State).MarkChangesMade()
        Repaint(True, False, False)
    End Sub

    Public Sub SetTile(X As UShort, Y As UShort, Plane As Byte, Tile As UShort)
        Dim Level = Levels.Levels(CurLevelID)
        Dim OldTile = Level.Data(X, Y, Plane)
        Level.Data(X, Y, Plane) = Tile
        State.MarkTileDirty(CurLevelID, Plane, X, Y, Tile, OldTile)
        ChangeMade()
    End Sub

    Public Sub FillPlane(Plane As Byte, Tile As UShort)
        Dim Level = Levels.Levels(CurLevelID)
        For Y = 0 To Level.Height - 1
            For X = 0 To Level.Width - 1
                Level.Data(X, Y, Plane) = Tile
            Next
        Next
        State.MarkPlaneDirty(CurLevelID, Plane)
        ChangeMade()
    End Sub

    Public Sub AddLevel()
        Dim Slot = CByte(Enumerable.Range(0, 100).First(Function(i) Not Levels.Levels.ContainsKey(CByte(i))))
        Levels.Levels(Slot) = New GalaxyLevel(8, 6) With {.Name = "New level"}
        SetCurLevel(Slot)
        ChangeMade()
    End Sub

    Public Sub DeleteCurrentLevel()
        DeleteLevel(CurLevelID, True)
        State.MoveToExtantLevel()
        UpdateLevelsList()
        UpdateLevelLabel()
    End Sub

    Public Sub ToggleTileTop(Tile As UShort)
        Dim Fore = TileInfo.ForeTiles(Tile)
        Fore.Top = If(Fore.Top = GalaxyTileTop.Solid, GalaxyTileTop.NotSolid, GalaxyTileTop.Solid)
        State.NotifyTileinfoChange(1)
        ChangeMade()
    End Sub

    Private Sub View_MouseClick(Sender As Object, E As MouseEventArgs) Handles View.MouseClick
        If Levels Is Nothing OrElse Not Levels.Levels.ContainsKey(CurLevelID) Then Return
        Dim Level = Levels.Levels(CurLevelID)
        If E.X \ 16 < Level.Width AndAlso E.Y \ 16 < Level.Height Then SetTile(CUShort(E.X \ 16), CUShort(E.Y \ 16), CByte(ComboPlane.SelectedIndex), CUShort(TextTile.Text))
    End Sub

    Private Sub View_Paint(Sender As Object, E As PaintEventArgs) Handles View.Paint
        If Levels Is Nothing OrElse Graphics Is Nothing OrElse Not Levels.Levels.ContainsKey(CurLevelID) Then Return
        Dim Level = Levels.Levels(CurLevelID)
        For Plane As Byte = 0 To 2
            For Y = 0 To Level.Height - 1
                For X = 0 To Level.Width - 1
                    Dim Tile = Level.Data(X, Y, Plane)
                    If Plane = 2 Then
                        If Tile <> 0 Then E.Graphics.DrawString(Tile.ToString, Font, Brushes.White, X * 16, Y * 16)
                    ElseIf Plane = 0 Or Tile <> 0 Then
                        E.Graphics.DrawImage(TileImage(Plane, Tile), X * 16, Y * 16)
                    End If
                Next
            Next
        Next
    End Sub

    Private Shared Function TileImage(Plane As Byte, Tile As UShort) As Bitmap
        If Not TileCache(Plane).ContainsKey(Tile) Then
            Dim Sheet = If(Plane = 0, Graphics.MainGraphics.UnmaskedBmp, Graphics.MainGraphics.MaskedBmp)
            Dim Columns = Sheet.Width \ 16
            TileCache(Plane)(Tile) = Sheet.Clone(New Rectangle((Tile Mod Columns) * 16, (Tile \ Columns) * 16, 16, 16), Sheet.PixelFormat)
        End If
        Return TileCache(Plane)(Tile)
    End Function
#End Region
End Class

Public Module Program
    ''' <summary>Starts the editor; the first argument names an extension assembly to load, the
    ''' second a VeriMaps key to sign on with.</summary>
    <STAThread> Sub Main(Args As String())
        Application.EnableVisualStyles()
        Dim Form As New Main
        If Args.Length > 1 Then Global.Abiathar.Main.VeriMapsCert = LoadCertificate(Args(1))
        If Args.Length > 0 Then Form.LoadExtensionAssembly(Args(0))
        Application.Run(Form)
    End Sub

    ''' <summary>Loads a VeriMaps user's key (RSA XML); the user's name is the file's name.</summary>
    Public Function LoadCertificate(KeyFile As String) As VeriMapsCertificate
        Using Rsa As New Security.Cryptography.RSACryptoServiceProvider
            Rsa.FromXmlString(IO.File.ReadAllText(KeyFile))
            Return New VeriMapsCertificate With {.Name = IO.Path.GetFileNameWithoutExtension(KeyFile), .RSA = Rsa.ExportParameters(True)}
        End Using
    End Function
End Module
