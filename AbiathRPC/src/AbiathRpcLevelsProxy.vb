Imports FMod

''' <summary>
''' Presents level data received from the server as an INextGenLevelSet, keeping the raw server
''' dictionary in LevelSet and a converted copy in TaggedLevels. Members for hashes, signatures and
''' tileinfo return Nothing or fixed values, and their setters keep nothing.
''' </summary>
Public Class AbiathRpcLevelsProxy
    Implements INextGenLevelSet 'Just so it compiles.

    ''' <summary>
    ''' The conversion runs once, here; if LevelSet is reassigned later, TaggedLevels is not rebuilt
    ''' from it.
    ''' </summary>
    Sub New(RawServerInfo As Dictionary(Of Integer, Bindings.LevelInformation))
        Me.LevelSet = RawServerInfo
        Me.TaggedLevels = Bindings.Conversion.GalaxyLevelsFromLevelInfo(RawServerInfo)
    End Sub

    Public LevelSet As Dictionary(Of Integer, Bindings.LevelInformation)
    ''' <summary>
    ''' The empty dictionary made here is replaced by the constructor's converted result.
    ''' </summary>
    Public TaggedLevels As New Dictionary(Of Byte, GalaxyLevel)

    Public ReadOnly Property Hash As Byte() Implements INextGenLevelSet.Hash
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HasTileinfo As Boolean Implements INextGenLevelSet.HasTileinfo
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsVeriMapsSigned As VeriMapsSignState Implements INextGenLevelSet.IsVeriMapsSigned
        Get
            ' Reporting NotSigned matches Hash, SignedHash, Signer and SigningCert all returning
            ' Nothing.
            Return VeriMapsSignState.NotSigned
        End Get
    End Property

    Property Levels As Dictionary(Of Byte, GalaxyLevel) Implements INextGenLevelSet.Levels
        Get
            Return TaggedLevels
        End Get
        Set(value As Dictionary(Of Byte, GalaxyLevel))
            ' The incoming value is discarded after the warning, so the getter keeps returning the
            ' same TaggedLevels dictionary.
            MsgBox("AbiathRPC detected an attempt to replace the level proxy's data.", MsgBoxStyle.Exclamation)
        End Set
    End Property

    Public ReadOnly Property SignedHash As Byte() Implements INextGenLevelSet.SignedHash
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Signer As String Implements INextGenLevelSet.Signer
        Get
            Return Nothing
        End Get
    End Property

    Property SigningCert As VeriMapsCertificate Implements INextGenLevelSet.SigningCert
        Get
            Return Nothing
        End Get
        Set(value As VeriMapsCertificate)
            ' This is a read-only property so just pretend somebody wrote to it.
        End Set
    End Property

    Property Tileinfo As GalaxyTiles Implements INextGenLevelSet.Tileinfo
        Get
            Return Nothing
        End Get
        Set(value As GalaxyTiles)
            ' This is a read-only property so just pretend somebody wrote to it.
        End Set
    End Property

    Public ReadOnly Property TileSize As Integer Implements INextGenLevelSet.TileSize
        Get
            ' Fixed at 16 because no tileinfo is held to derive a size from.
            Return 16
        End Get
    End Property
End Class
