' Free-text filter: the trimmed UserText becomes the expression IsLike("text"), so typing " ab* "
' gives IsLike("ab*"), and emptying the text clears the expression. The trim runs before the
' change check, so adding only surrounding spaces does not rebuild the filter.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition

Namespace ViewModel.AutoFilters
Public MustInherit Class InputTextFilterBase
    Inherits FilterViewBase

    Private _UserText As String

    Public Property UserText As String
        Get
            Return _UserText
        End Get
        Set(value As String)
            If [Set](Function() UserText, _UserText, value.Trim) Then
                If _UserText <> "" Then
                    Expression = $"IsLike(""{_UserText}"")"
                Else
                    Expression = ""
                End If
            End If
        End Set
    End Property

    Public Sub New(provider As IDataGridPropertyProvider, path As PathInfo)
        MyBase.New(provider, path)
    End Sub

    ''' <summary>
    ''' Emptying UserText already resets Expression through the setter above.
    ''' </summary>
    Protected Overrides Sub _Clear()
        UserText = ""
    End Sub
    Public Sub New(def As DefinitionFieldBase, provider As IDataGridPropertyProvider, path As PathInfo)
        MyBase.New(provider, path)
        _SourceDefinition = def
    End Sub

End Class
End Namespace
