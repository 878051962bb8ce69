Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Syrenia.Expressions
Imports JSUserEngine.Scripting

Namespace ViewModel
    ''' <summary>
    ''' The row's script functions and user fields, and the Syrenia
    ''' matching of its record (IBoolMatchable), which the record's service object answers.
    ''' </summary>
    Partial Public MustInherit Class PropertyBagWrapperBase

        ''' <summary>
        ''' The script behind Func[name] (name($) with the row as $).
        ''' </summary>
        Protected Overridable Function ScriptFunctionFactory(script As String, source As PropertyBagWrapperBase) As AsyncScriptResult(Of PropertyBagWrapperBase)
            ' The default runs the script against the given row as $; a subclass can override this
            ' to supply a different script object for Func[name].
            Return New Scripting.ViewServiceObjectScript(script, source)
        End Function

        ''' <summary>
        ''' The value of a user field (FieldValue[id]); a plain wrapper has none.
        ''' </summary>
        Protected Overridable Function _GetFieldValue(path As String) As ObservableValueBase
            ' A plain wrapper answers every path with StaticValue.Null; a subclass that holds user
            ' fields overrides this to return that field's value.
            Return StaticValue.Null
        End Function

        ''' <summary>
        ''' Every IBoolMatchable member passes its arguments unchanged to the record behind the row
        ''' (SourceViewObject.Target), so a Syrenia expression matches a row exactly as it would
        ''' match that record.
        ''' </summary>
        Public Function MatchValueAsync(path As String, value As String, matchType As MatchTypes, matchOptions As MatchOptions) As Task(Of Boolean) Implements IBoolMatchable.MatchValueAsync
            Return SourceViewObject.Target.MatchValueAsync(path, value, matchType, matchOptions)
        End Function

        ''' <summary>
        ''' Emptiness is judged by the record's stored data at path, not by anything the row adds.
        ''' </summary>
        Public Function IsEmptyAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsEmptyAsync
            Return SourceViewObject.Target.IsEmptyAsync(path)
        End Function

        ''' <summary>
        ''' This check, MatchDefinition and the two user checks return the record's answer directly
        ''' without a task.
        ''' </summary>
        Public Function MatchDocumentStatus(intValue As Integer) As Boolean Implements IBoolMatchable.MatchDocumentStatus
            Return SourceViewObject.Target.MatchDocumentStatus(intValue)
        End Function

        Public Function IsValidAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsValidAsync
            Return SourceViewObject.Target.IsValidAsync(path)
        End Function

        Public Function IsOwnedAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsOwnedAsync
            Return SourceViewObject.Target.IsOwnedAsync(path)
        End Function

        Public Function MatchDefinition(definition As String) As Boolean Implements IBoolMatchable.MatchDefinition
            Return SourceViewObject.Target.MatchDefinition(definition)
        End Function

        ''' <summary>
        ''' Which user is current is decided by the record's own check; the row adds no logic.
        ''' </summary>
        Public Function MadeByCurrentUser() As Boolean Implements IBoolMatchable.MadeByCurrentUser
            Return SourceViewObject.Target.MadeByCurrentUser()
        End Function

        Public Function MadeByUser(userID As String) As Boolean Implements IBoolMatchable.MadeByUser
            Return SourceViewObject.Target.MadeByUser(userID)
        End Function

    End Class
End Namespace
