Imports FMod

''' <summary>
''' A render plane that draws nothing and only forwards edits. MarkDirty and UpdateTile report the
''' watched level and plane to the extension instance. The plane is fixed at construction, and the
''' level is set through SetRenderLevel.
''' </summary>
Public Class WatchdogRenderPlane
    Implements Abiathar.Interop.ILevelRenderPlane

    Sub New(WatchPlane As Byte)
        WatchedPlane = WatchPlane
    End Sub

    Public WatchedPlane As Byte

    ''' <summary>
    ''' Stays 0 until SetRenderLevel runs, so changes reported before that are attributed to level
    ''' 0.
    ''' </summary>
    Public WatchedLevel As Byte

    Public ReadOnly Property ConsiderOffset As Boolean Implements Abiathar.Interop.ILevelRenderPlane.ConsiderOffset
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HasTileinfo(Plane As Byte) As Boolean Implements Abiathar.Interop.ILevelRenderPlane.HasTileinfo
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Image As Drawing.Bitmap Implements Abiathar.Interop.ILevelRenderPlane.Image
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' IsEphemeral is True while RenderEphemeral does nothing and Image is Nothing, so this plane
    ''' adds nothing to the drawn output.
    ''' </summary>
    Public ReadOnly Property IsEphemeral As Boolean Implements Abiathar.Interop.ILevelRenderPlane.IsEphemeral
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property LevelPlane As Byte Implements Abiathar.Interop.ILevelRenderPlane.LevelPlane
        Get
            Return WatchedPlane
        End Get
    End Property

    Public ReadOnly Property NeedsUpdate As Boolean Implements Abiathar.Interop.ILevelRenderPlane.NeedsUpdate
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property PlaneName As String Implements Abiathar.Interop.ILevelRenderPlane.PlaneName
        Get
            ' For example, plane 1 gives "AbiathRPC:Watchdog1".
            Return "AbiathRPC:Watchdog" & WatchedPlane
        End Get
    End Property

    Public ReadOnly Property RenderNow As Boolean Implements Abiathar.Interop.ILevelRenderPlane.RenderNow
        Get
            Return False
        End Get
    End Property

    Sub MarkDirty() Implements Abiathar.Interop.ILevelRenderPlane.MarkDirty
        ' Reports a change to the whole plane rather than to one tile.
        AbiathRpcExtension.Instance.NotifyPlaneChange(WatchedLevel, WatchedPlane)
    End Sub

    Sub Render() Implements Abiathar.Interop.ILevelRenderPlane.Render
        ' We simply do not need to do horrible things
        '  to render something that only exists on the server.
    End Sub

    Sub RenderEphemeral(Graphics As Drawing.Graphics, PixelsPerTile As Integer, XOffset As Integer, YOffset As Integer) Implements Abiathar.Interop.ILevelRenderPlane.RenderEphemeral
        ' Ditto as above.
    End Sub

    Sub SetRenderLevel(Level As Abiathar.Interop.IAbiatharLevelWrapper) Implements Abiathar.Interop.ILevelRenderPlane.SetRenderLevel
        WatchedLevel = AbiathRpcExtension.Instance.FindLevelID(Level)
    End Sub

    Sub SetStateAccessor(State As Abiathar.Interop.IAbiatharState) Implements Abiathar.Interop.ILevelRenderPlane.SetStateAccessor
        ' We have no interest in specific state accessors -- Abiathar.Main.State is always right.
    End Sub

    Function UpdateTile(X As UShort, Y As UShort, NewTile As UShort, OldTile As UShort) As Boolean Implements Abiathar.Interop.ILevelRenderPlane.UpdateTile
        ' The parameters arrive as NewTile then OldTile, but the notification takes OldTile before
        ' NewTile, so the order here is deliberate.
        AbiathRpcExtension.Instance.NotifyTileChange(WatchedLevel, WatchedPlane, X, Y, OldTile, NewTile)
        Return True
    End Function

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' No managed resources here.
        End If

        ' Only records that disposal happened; the plane holds nothing to release.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements Abiathar.Interop.ILevelRenderPlane.Dispose
        ' Do the damn thing.
        Dispose(True)
    End Sub

End Class
