Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports GalaSoft.MvvmLight.CommandWpf

Namespace ViewModel

    Public Class ViewDefinitionElement
        Inherits ViewInternalObjectBase

        Sub New(ByVal modelObject As ProjectDefinition, ByVal displayContext As WorkspaceContext, ByVal desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
        End Sub

        Public ReadOnly Property Definition As ProjectDefinition
            Get
                Return Target
            End Get
        End Property

        ''' <summary>
        ''' A project whose ParentID is the empty GUID gives "/Name". Otherwise the parent is looked
        ''' up by ObjectID and cast to ProjectHeader, giving "Parent/Name". Any exception returns
        ''' "", including First finding no match or the cast yielding Nothing.
        ''' </summary>
        Private Function [PathToThis]() As String
            Try
                Dim projectName = DisplayName.Value

                If Target.ParentID.MatchesEmptyGUID Then
                    Return $"/{projectName}"
                Else
                    Dim parentName = TryCast((From o In InternalLibrary.Singleton.Objects
                                Where o.Target.ObjectID = Target.ParentID).First.Target, ProjectHeader).ProjectName
                    Return $"{parentName}/{projectName}"
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Overrides Function GetDragText() As String
            Dim path = PathToThis()
            If String.IsNullOrEmpty(path) Then Return String.Empty
            Return $"<Include Path=""raw://{path}""/>"
        End Function

    End Class

End Namespace
