' Builds a content group that lists the field definitions of one record or sub-entry. The group
' sits on a fresh DefinitionContentGroup in the root's workspace context. Its children come from
' the items of the root's own definition, and a single counter is shared across the creation of
' all of them.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports Newtonsoft.Json

Namespace ViewModel
    Public Class RootContentGroup
        Inherits ViewServiceContentGroup

        ''' <summary>
        ''' The record or sub-entry whose fields this group lists.
        ''' </summary>
        Private ReadOnly _Root As ViewServiceObjectBase

        Public Sub New(root As ViewServiceObjectBase)
            MyBase.New(root.WorkspaceContext, New DefinitionContentGroup(), root.RootObject)
            _Root = root
        End Sub

        Protected Overrides Function _GetChildren() As IEnumerable(Of ViewModelBase)

            Dim nm As New IntCounter(1, 1)
            ' The cast assumes the root's definition is a DefinitionWithItems and throws
            ' otherwise. Non-field items are skipped. Select is lazy, so CreateChild runs only
            ' when the result is enumerated, and one counter instance is used by every child of
            ' that enumeration.
            Return DirectCast(_Root.Definition, DefinitionWithItems).Items.Where(Function(Item As DefinitionBase) TypeOf Item Is DefinitionFieldBase).Select(Function(item) CreateChild(item, nm))

        End Function

    End Class
End Namespace
