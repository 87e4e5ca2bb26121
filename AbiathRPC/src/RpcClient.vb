Imports System.ServiceModel
Imports FMod
''' <summary>
''' Reentrant lets WCF deliver these callbacks while this instance is waiting on an outgoing call.
''' The raised MaxItemsInObjectGraph allows large payloads such as whole plane arrays.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, MaxItemsInObjectGraph:=Integer.MaxValue)>
Public Class RpcClient
    Implements Bindings.IAbiathRpcClient

    ''' <summary>
    ''' Each handler runs its edits on the form's thread through Invoke. PerformingUpdateFromServer
    ''' is True during the edits, and the Finally clears it even if an edit throws. Both ID maps are
    ''' filled so later server messages, keyed by GUID, can find the local slot.
    ''' </summary>
    Public Sub LevelCreated(Position As Byte, Info As Bindings.LevelInformation) Implements Bindings.IAbiathRpcClient.LevelCreated
        With AbiathRpcExtension.Instance
            .AbiatharForm.Invoke(Sub()
                                     Try
                                         .PerformingUpdateFromServer = True
                                         .AbiatharForm.InsertLevel(Bindings.Conversion.TaggedLevelFromLevelInfo(Info), Position, True)
                                         .ServerIdsByLocalId(Position) = Info.UniqueID
                                         .LocalIdsByServerId(New Guid(Info.UniqueID)) = Position
                                         ' Reselects the level when the new level was inserted at
                                         ' the slot currently being viewed, so the view shows the
                                         ' new data.
                                         If Abiathar.Main.CurLevelID = Position Then .AbiatharForm.SetCurLevel(Position)
                                         .AbiatharForm.UpdateLevelsList()
                                     Finally
                                         .PerformingUpdateFromServer = False
                                     End Try
                                 End Sub)
        End With
    End Sub

    Public Sub LevelDeleted(ID As Byte()) Implements Bindings.IAbiathRpcClient.LevelDeleted
        With AbiathRpcExtension.Instance
            .AbiatharForm.Invoke(Sub()
                                     Dim Guid = New Guid(ID)
                                     ' This lookup runs before the Try, so a GUID with no local
                                     ' mapping fails before the flag is set.
                                     Dim Local = .LocalIdsByServerId(Guid)
                                     Try
                                         .PerformingUpdateFromServer = True
                                         .AbiatharForm.DeleteLevel(Local, False)
                                         .LocalIdsByServerId.Remove(Guid)
                                         .ServerIdsByLocalId.Remove(Local)
                                         ' The view is moved to a level that still exists, in case
                                         ' the deleted level was the one shown.
                                         .State.ViewState.MoveToExtantLevel()
                                         .AbiatharForm.UpdateLevelsList()
                                     Finally
                                         .PerformingUpdateFromServer = False
                                     End Try
                                 End Sub)
        End With
    End Sub

    ''' <summary>
    ''' Info maps a plane index to that plane's full tile array. Each array is copied into the local
    ''' level, and the plane is marked dirty only if the level has a view state. The form repaints
    ''' once, after all planes are copied.
    ''' </summary>
    Public Sub PlanesChanged(LevelID As Byte(), Info As Dictionary(Of Byte, UShort())) Implements Bindings.IAbiathRpcClient.PlanesChanged
        With AbiathRpcExtension.Instance
            .AbiatharForm.Invoke(Sub()
                                     Dim ServerId = New Guid(LevelID)
                                     Dim Local = .LocalIdsByServerId(ServerId)
                                     Dim Level = Abiathar.Main.Levels.Levels(Local)
                                     Try
                                         .PerformingUpdateFromServer = True
                                         For Each Change In Info
                                             Bindings.Conversion.CopyPlaneToGalaxyLevel(Level, Change.Key, Change.Value, 0)
                                             If Abiathar.Main.LevelViewStates.ContainsKey(Local) Then
                                                 .State.ViewState.MarkPlaneDirty(Local, Change.Key)
                                             End If
                                         Next
                                         .AbiatharForm.Repaint(True, False, False)
                                     Finally
                                         .PerformingUpdateFromServer = False
                                     End Try
                                 End Sub)
        End With
    End Sub

    ''' <summary>
    ''' The type of the decoded entry chooses between foreground and background tileinfo. After the
    ''' write, the accessor's value is stored in LastTileinfoState, at index 1 for foreground and 0
    ''' for background. Unlike the other handlers, this one does not set PerformingUpdateFromServer.
    ''' </summary>
    Public Sub TileinfoChanged(TileID As UShort, NewProps() As Byte) Implements Bindings.IAbiathRpcClient.TileinfoChanged
        With AbiathRpcExtension.Instance
            .AbiatharForm.Invoke(Sub()
                                     Dim Converted = Bindings.Conversion.BytesToTileinfoEntry(NewProps)
                                     If TypeOf Converted Is GalaxyForeTile Then
                                         Abiathar.Main.TileInfo.ForeTiles(TileID) = Converted
                                         .LastTileinfoState(1)(TileID) = .State.TileinfoAccessor.ForegroundTileProp(TileID)
                                     Else
                                         Abiathar.Main.TileInfo.BackTiles(TileID) = Converted
                                         .LastTileinfoState(0)(TileID) = .State.TileinfoAccessor.BackgroundTileProp(TileID)
                                     End If
                                     ' Chosen by payload length, not by the branch above: a 2-byte
                                     ' payload notifies with 0, and any other length notifies with
                                     ' 1.
                                     .State.NotifyTileinfoChange(If(NewProps.Length = 2, 0, 1))
                                 End Sub)
        End With
    End Sub

    ''' <summary>
    ''' Writes each changed tile at (X, Y, Plane). Both the new and old values go to MarkTileDirty,
    ''' but only for levels that have a view state.
    ''' </summary>
    Public Sub TilesChanged(LevelID() As Byte, Info As List(Of Bindings.ChangedTileInformation)) Implements Bindings.IAbiathRpcClient.TilesChanged
        With AbiathRpcExtension.Instance
            .AbiatharForm.Invoke(Sub()
                                     Dim ServerId = New Guid(LevelID)
                                     Dim Local = .LocalIdsByServerId(ServerId)
                                     Dim Level = Abiathar.Main.Levels.Levels(Local)
                                     Try
                                         .PerformingUpdateFromServer = True
                                         For Each Change In Info
                                             Level.Data(Change.X, Change.Y, Change.Plane) = Change.NewTile
                                             If Abiathar.Main.LevelViewStates.ContainsKey(Local) Then
                                                 .State.ViewState.MarkTileDirty(Local, Change.Plane, Change.X, Change.Y, Change.NewTile, Change.OldTile)
                                             End If
                                         Next
                                         .AbiatharForm.Repaint(True, False, False)
                                     Finally
                                         .PerformingUpdateFromServer = False
                                     End Try
                                 End Sub)
        End With
    End Sub

    ''' <summary>
    ''' Returns only the millisecond part of the current time, from 0 to 999, not a full timestamp.
    ''' At 12:00:00.250 it returns 250.
    ''' </summary>
    Function Ping() As Integer Implements Bindings.IAbiathRpcClient.Ping
        Return Now.Millisecond
    End Function
End Class
