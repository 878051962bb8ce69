' Describes a project definition by its path, along with its XML body, XAML resources, behavior
' XML and script, all of which default to "". The path alone makes it valid and also serves as its
' display name.
Imports pelnevio.todoService.Definition

Public Class ProjectDefinition
    Inherits InternalObjectXMLBase

    Public Property DefinitionPath As String = ""
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            ' An empty path, including one set back to "", makes the definition invalid.
            Return (DefinitionPath <> "")
        End Get
    End Property
    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    Private Shared _ClassDescriptionProperties As ClassDescription = ClassDescription.Register(Of ProjectDefinition)("definition", "xml", "Definition")
    Public Overrides Function _GetDisplayName() As String
        Return DefinitionPath
    End Function
    <System.ComponentModel.Browsable(False)>
    Public Property XAMLResources As String = ""
    <System.ComponentModel.Browsable(False)>
    Public Property BehaviorXML As String = ""
    <System.ComponentModel.Browsable(False)>
    Public Property Script As String = ""
End Class
