' Stand-in for the editor's dependency-file and graphics classes: plain holders of what the
' editor reads from them.
Namespace Interop
    Public Class AbiatharDependencyFile
        Public Config As Dictionary(Of String, FleexConfig)
    End Class

    Public Class AbiatharFileConfig
        Inherits FleexConfig
        Public DefaultSet, MapType As String
        Public ModifySignature As Boolean
        Public InfoplaneTileCount As Integer
        Public MapFiles As MapFileConfig
        Public CreationInfo As DepsFileCreationInfo
        Public TileInfoLoader As TileinfoUsageConfig
        Public EgaSettings As GraphSettings

        Public Class MapFileConfig
        End Class

        Public Enum MapSourceKind
            Files
            Rpc
        End Enum

        Public Class DepsFileCreationInfo
            Private MapSource As MapSourceKind
        End Class

        Public Class TileinfoUsageConfig
            Public UseTileinfo As Boolean
        End Class

        Public Class GraphSettings
            Public EgaHeadEntryLength, BackTileStart, BackTileCount, ForeTileStart, ForeTileCount As Integer
        End Class
    End Class

    Public Class BitmapGraphics
        Public UnmaskedBmp, MaskedBmp As Bitmap
    End Class

    Public Class AbiatharGraphics
        Public MainGraphics As BitmapGraphics
    End Class

    ''' <summary>The editor's tile-property overlay plane; the stand-in keeps no overlay caches.</summary>
    Public Class PropertyRenderPlane
        Public Shared Sub ClearOverlayCache()
        End Sub
        Public Shared Sub ClearTileOverlayCache()
        End Sub
    End Class
End Namespace
