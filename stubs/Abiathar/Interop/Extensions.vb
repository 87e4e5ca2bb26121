' Stand-in for the editor's extension interfaces and the event types it raises on its event bus.
Namespace Interop
    Public Interface IAbiatharExtension
        ReadOnly Property Metadata As AbiatharExtensionMetadata
    End Interface

    Public Interface IAbiatharExtensionServer
        Function LoadExtensions() As List(Of IAbiatharExtension)
        Sub ExtensionLoadFail(Extension As IAbiatharExtension, Problem As Exception)
    End Interface

    Public Class AbiatharExtensionMetadata
        Public Name, Version, Author, Description, LongDescription As String
        Public Logo As Image
        Public Measurements As Func(Of String, Object)
    End Class

    ''' <summary>Marks an extension's method that handles the event its one parameter's type names.</summary>
    <AttributeUsage(AttributeTargets.Method)> Public Class AbiatharEventBusAttribute : Inherits Attribute
    End Class

    Public Class AbiatharExtensionsLoadedEvent
        Public State As IAbiatharState
    End Class

    Public Class AbiatharSetupMenuStripEvent
        Public MenuStrip As MenuStrip
    End Class

    Public Class AbiatharLevelViewStateInitializeEvent
        Public Planes As New List(Of ILevelRenderPlane)
    End Class

    Public Class AbiatharClosingEvent
    End Class
End Namespace
