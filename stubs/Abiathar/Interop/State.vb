' Stand-in for the editor's state and render-plane interfaces, with the editor's own classes
' behind them. The state keeps nothing of its own: all of it lives in Main's shared fields.
Namespace Interop
    Public Interface IUndoableAction
    End Interface

    Public Interface IAbiatharLevelWrapper
    End Interface

    Public Interface ITileinfoAccessor
        Function BackgroundTileProp(Tile As UShort) As ULong
        Function ForegroundTileProp(Tile As UShort) As ULong
    End Interface

    Public Interface ILevelViewStateAccessor
        Sub MarkTileDirty(Level As Byte, Plane As Byte, X As UShort, Y As UShort, NewTile As UShort, OldTile As UShort)
        Sub MarkPlaneDirty(Level As Byte, Plane As Byte)
        Sub MoveToExtantLevel()
    End Interface

    Public Interface IAbiatharState
        ReadOnly Property TileinfoAccessor As ITileinfoAccessor
        ReadOnly Property ViewState As ILevelViewStateAccessor
        Sub PushUndoStack(Action As IUndoableAction)
        Sub MarkChangesMade()
        Sub NotifyTileinfoChange(Kind As Integer)
    End Interface

    Public Interface ILevelRenderPlane
        ReadOnly Property ConsiderOffset As Boolean
        ReadOnly Property HasTileinfo(Plane As Byte) As Boolean
        ReadOnly Property Image As Bitmap
        ReadOnly Property IsEphemeral As Boolean
        ReadOnly Property LevelPlane As Byte
        ReadOnly Property NeedsUpdate As Boolean
        ReadOnly Property PlaneName As String
        ReadOnly Property RenderNow As Boolean
        Sub MarkDirty()
        Sub Render()
        Sub RenderEphemeral(Graphics As Graphics, PixelsPerTile As Integer, XOffset As Integer, YOffset As Integer)
        Sub SetRenderLevel(Level As IAbiatharLevelWrapper)
        Sub SetStateAccessor(State As IAbiatharState)
        Function UpdateTile(X As UShort, Y As UShort, NewTile As UShort, OldTile As UShort) As Boolean
        Sub Dispose()
    End Interface

    Public Class AbiatharState
        Implements IAbiatharState, ITileinfoAccessor, ILevelViewStateAccessor

        Public ReadOnly Property TileinfoAccessor As ITileinfoAccessor Implements IAbiatharState.TileinfoAccessor
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ViewState As ILevelViewStateAccessor Implements IAbiatharState.ViewState
            Get
                Return Me
            End Get
        End Property

        Public Sub PushUndoStack(Action As IUndoableAction) Implements IAbiatharState.PushUndoStack
            Main.UndoStack.Push(Action)
        End Sub

        Public Sub MarkChangesMade() Implements IAbiatharState.MarkChangesMade
            Main.ChangesMade = True
        End Sub

        Public Sub NotifyTileinfoChange(Kind As Integer) Implements IAbiatharState.NotifyTileinfoChange
            Main.Instance.Repaint(True, False, False)
        End Sub

        ''' <summary>A tile's properties packed a byte each, as the tileinfo file holds them.</summary>
        Private Shared Function Pack(Values As IEnumerable(Of Byte)) As ULong
            Return Values.Select(Function(b, i) CULng(b) << (8 * i)).Aggregate(0UL, Function(a, b) a Or b)
        End Function

        Public Function BackgroundTileProp(Tile As UShort) As ULong Implements ITileinfoAccessor.BackgroundTileProp
            Dim T = Main.TileInfo.BackTiles(Tile)
            Return Pack({T.AnimTime, BaseOps.SByteToByte(T.AnimOffset)})
        End Function

        Public Function ForegroundTileProp(Tile As UShort) As ULong Implements ITileinfoAccessor.ForegroundTileProp
            Dim T = Main.TileInfo.ForeTiles(Tile)
            Return Pack({T.AnimTime, BaseOps.SByteToByte(T.AnimOffset), CByte(T.Top), CByte(T.Bottom), CByte(-CInt(T.SolidLeft)), CByte(-CInt(T.SolidRight)), CByte(T.Special), CByte(-CInt(T.IsForeground))})
        End Function

        Public Sub MarkTileDirty(Level As Byte, Plane As Byte, X As UShort, Y As UShort, NewTile As UShort, OldTile As UShort) Implements ILevelViewStateAccessor.MarkTileDirty
            For Each P In Main.LevelViewStates(Level).Planes.Where(Function(r) r.LevelPlane = Plane)
                P.UpdateTile(X, Y, NewTile, OldTile)
            Next
        End Sub

        Public Sub MarkPlaneDirty(Level As Byte, Plane As Byte) Implements ILevelViewStateAccessor.MarkPlaneDirty
            For Each P In Main.LevelViewStates(Level).Planes.Where(Function(r) r.LevelPlane = Plane)
                P.MarkDirty()
            Next
        End Sub

        ''' <summary>Moves the view to a level that exists, if the current one is gone.</summary>
        Public Sub MoveToExtantLevel() Implements ILevelViewStateAccessor.MoveToExtantLevel
            If Main.Levels.Levels.Count > 0 AndAlso Not Main.Levels.Levels.ContainsKey(Main.CurLevelID) Then Main.Instance.SetCurLevel(Main.Levels.Levels.Keys.Min)
        End Sub
    End Class

    ''' <summary>A level's view: the render planes that watch it.</summary>
    Public Class LevelViewState
        Public Planes As New List(Of ILevelRenderPlane)
    End Class

    Public Class LevelWrapper
        Implements IAbiatharLevelWrapper
        Friend ReadOnly Property GalaxyLevel As GalaxyLevel
        Sub New(Level As GalaxyLevel)
            GalaxyLevel = Level
        End Sub
    End Class
End Namespace
