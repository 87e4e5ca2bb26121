' Settings for the ARPC server, split into three classes that each derive from BriberiaConfig and
' carry BriberiaConfHost. The top-level class holds the network and access options, the map and
' tileset file paths, a list of per-user entries and one tileinfo settings object. The list and
' the object are created with the instance, so by default they are never Nothing.
Imports Abiathar.Interop

<BriberiaConfHost()> _
Public Class ArpcServerConfig
    Inherits BriberiaConfig

    <BriberiaConfComment("IP or domain name to listen on")> Public Binding As String = "localhost"
    <BriberiaConfComment("TCP port to listen on")> Public Port As Integer = 3150
    <BriberiaConfComment("List of users allowed to connect")> Public AllowedUsers As New List(Of ArpcUserPrivileges)
    <BriberiaConfComment("Whether to allow unauthenticated access")> Public OpenAccess As Boolean = False
    <BriberiaConfComment("Whether to allow all VeriMaps-authenticated users")> Public VeriMapsApproved As Boolean = True
    <BriberiaConfComment("Where VeriMaps certificates (<user>.acert) are fetched from: a URL or folder ending in /")> Public VeriMapsCertSource As String = "https://verimaps.example/verimaps/"
    ''' <summary>
    ''' This and the other file-path fields have no default and stay Nothing until set.
    ''' </summary>
    <BriberiaConfComment("Background tileset image")> Public BackTiles As String
    <BriberiaConfComment("Foreground/infoplane tileset image")> Public ForeTiles As String
    <BriberiaConfComment("GAMEMAPS file")> Public GameMaps As String
    <BriberiaConfComment("MAPHEAD file")> Public MapHead As String
    <BriberiaConfComment("Tileinfo settings (optional)")> Public TileInfo As New ArpcTileinfoSettings
    <BriberiaConfComment("ADEPS file fragment to merge at client (optional)")> Public ClientAdeps As String
End Class

<BriberiaConfHost()> _
Public Class ArpcUserPrivileges
    Inherits BriberiaConfig

    Public Username As String
    Public IsAdmin As Boolean
    Public Password As String
    Public PasswordIsHashed As Boolean
    ''' <summary>
    ''' This is the only field in these classes marked BriberiaConfExempt.
    ''' </summary>
    <BriberiaConfExempt()> Public TemporaryAccount As Boolean
End Class

<BriberiaConfHost()> _
Public Class ArpcTileinfoSettings
    Inherits BriberiaConfig

    Public TileinfoFile As String
    ''' <summary>
    ''' Both counts are declared in one statement and default to zero.
    ''' </summary>
    Public BackTileCount, ForeTileCount As Integer
End Class
