' Turns a content group definition into a container node whose children come from the group's
' definition items, and whose XML export is just its children's elements placed together.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition

Namespace ViewModel
Public Class ViewServiceContentGroup
    Inherits ViewServiceModelBase(Of DefinitionContentGroup)

    Public Sub New(displayContext As WorkspaceContext, definition As DefinitionContentGroup, root As ViewServiceObject)
        MyBase.New(displayContext, definition, root, Nothing)
        _PresentationMode = Enumerations.ItemContainerPresentationModes.Container
    End Sub

    ''' <summary>
    ''' The group has no path segment of its own.
    ''' </summary>
    Protected Overrides Function _PathSegment() As String
        Return ""
    End Function

    Protected Overrides Function _GetChildren() As IEnumerable(Of ViewModelBase)
        Return GetViewChildrenFromDefinitionItems(Definition)
    End Function


    Public Overrides Function GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        ' No wrapper element is emitted for the group; each child's elements appear side by side,
        ' in child order.
        Return (From Child In Children Select Child).SelectMany(Function(c) c.GetXElements(options))
    End Function
End Class
End Namespace
