' Root of an XML "Commands" document. It holds a list of Command elements read as WPFCommandBase,
' a Preload attribute string, and an Options attribute parsed as WorkspaceFlags. The static
' constructor registers WPFCommandBase and ViewModelDescriptorBase with XMLHelper for this type
' before first use. New instances start with no options set.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService
Imports pelnevio.todoService.ViewModel


Namespace ViewModel

    <XmlRoot("Commands")>
    Public Class WPFCommandCollection

        Public Sub New()
            WorkspaceOptions = WorkspaceFlags.None
        End Sub
        Shared Sub New()
            XMLHelper.Register(Of WPFCommandCollection)(GetType(WPFCommandBase), GetType(ViewModelDescriptorBase))
        End Sub

        <Flags>
        Public Enum WorkspaceFlags
            ''' <summary>
            ''' None is 0, so setting both flags gives 3.
            ''' </summary>
            None
            DisableOnlineSearch = 1
            DisableMenuSearch = 2
        End Enum

        <XmlAttribute("Preload")>
        Public Property PreloadDefinitions As String
        <XmlElement("Command", GetType(WPFCommandBase))>
        Public Property Items As List(Of WPFCommandBase)

        <XmlAttribute("Options")>
        Public Property WorkspaceOptions As WorkspaceFlags


    End Class
End Namespace
