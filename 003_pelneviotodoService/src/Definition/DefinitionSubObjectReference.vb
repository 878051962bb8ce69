' Describes a reference field that picks sub-objects, adding the path to those sub-objects and the
' ID of their source. It inherits all value handling from DefinitionObjectReference and changes
' only the type name, the editor and the viewer.
Imports System.Xml.Serialization
Imports pelnevio.todoService.Definition


Namespace Definition

    <XmlRoot("Field")>
    <XmlType("SubReference")>
    Public Class DefinitionSubObjectReference
        Inherits DefinitionObjectReference


        Public Overrides Function _GetFieldTypeName() As String
            Return "SubReference"
        End Function

        ''' <summary>
        ''' Serialized under the attribute name PathToSubobjects, so renaming the property does not
        ''' change the XML.
        ''' </summary>
        <XmlAttribute("PathToSubobjects")>
        Public Property SelectionPath As String

        ''' <summary>
        ''' Serialized under the attribute name SourceID.
        ''' </summary>
        <XmlAttribute("SourceID")>
        Public Property SelectionProviderID As String


        Public Overrides ReadOnly Property DefaultEditorType As Enumerations.EditorTypes
            Get
                If Me.Mode = ReferenceSelectionModes.SinglePick Then Return Enumerations.EditorTypes.SingleSubReferencePicker

                Return Enumerations.EditorTypes.MultiSubReferencePicker
            End Get
        End Property

        ''' <summary>
        ''' The viewer ignores Mode, unlike the editor above.
        ''' </summary>
        Public Overrides ReadOnly Property DefaultViewerType() As Enumerations.ViewerTypes
            Get
                Return Enumerations.ViewerTypes.SubReferenceViewer
            End Get
        End Property


    End Class


    ''' <summary>
    ''' Holds the Allow, Deny and SearchIn rules as raw attribute text; this class does not
    ''' interpret them.
    ''' </summary>
    <XmlRoot("Selection")>
    Public Class ReferenceSelection

        <XmlAttribute>
        Public Property Allow As String

        <XmlAttribute>
        Public Property Deny As String

        <XmlAttribute>
        Public Property SearchIn As String

        ''' <summary>
        ''' Gets or sets a "Watcher" that triggers changes in the available selection
        ''' </summary>
        ''' <remarks>mostly used for FileFields</remarks>
        Public Property Watcher As Behaviors.Watcher


    End Class

End Namespace
