' An attachment field reported as type "Image" whose default editor and viewer are the image ones.
' Storing, parsing, display text and matching all come unchanged from DefinitionAttachment.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Enumerations

Namespace Definition
    <Xml.Serialization.XmlRoot("Field")>
    <Xml.Serialization.XmlType("Image")>
    Public Class DefinitionImage
        Inherits DefinitionAttachment

        ''' <summary>
        ''' This name, not "Attachment", identifies the field type.
        ''' </summary>
        Public Overrides Function _GetFieldTypeName() As String
            Return "Image"
        End Function

        Private _DefaultEditorType As EditorTypes = EditorTypes.ImageEditor
        Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
            Get
                Return _DefaultEditorType
            End Get
        End Property


        Private _DefaultViewerType As ViewerTypes = ViewerTypes.ImageViewer
        Public Overrides ReadOnly Property DefaultViewerType As ViewerTypes
            Get
                Return _DefaultViewerType
            End Get
        End Property

    End Class
End Namespace
