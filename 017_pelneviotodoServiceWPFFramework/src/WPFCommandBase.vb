' Serves as an XML-serializable base for WPF commands that run their work in the background and
' can be found by text search. Execute checks CanExecute and starts TryExecuteAsync without
' waiting for it. It then closes the main menu on the shared workspace and raises
' CanExecuteChanged. Exceptions from the work are logged as warnings and not rethrown.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

<Serializable>
<Xml.Serialization.XmlRoot("Command")>
Public MustInherit Class WPFCommandBase
    Inherits Definition.DefinitionCommand
    Implements Windows.Input.ICommand, IFindable

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    <Xml.Serialization.XmlAttribute>
    Public Property IsFavorite As Boolean

    Public Event CanExecuteChanged As EventHandler Implements Windows.Input.ICommand.CanExecuteChanged

    Protected Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, New EventArgs)
    End Sub

    Protected Overridable Function _CanExecute(parameter As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A subclass overrides either this method or _ExecuteAsync. If it overrides neither, this
    ''' throws, and TryExecuteAsync logs the exception.
    ''' </summary>
    Protected Overridable Function _Execute(parameter As Object) As Task
        Throw New NotImplementedException("Must implement _Execute if _ExecuteAsync is not implemented")
    End Function

    ''' <summary>
    ''' Runs _Execute on the thread pool through Task.Run, so a synchronous override does not block
    ''' the caller.
    ''' </summary>
    Protected Overridable Function _ExecuteAsync(parameter As Object) As Task
        Return Task.Run(Function() _Execute(parameter))
    End Function

    Private Async Function TryExecuteAsync(parameter As Object) As Task
        Try
            Await _ExecuteAsync(parameter)
        Catch ex As Exception
            log.Warn(ex, "Command Execution Failed")
        End Try
    End Function

    Public Function CanExecute(parameter As Object) As Boolean Implements Windows.Input.ICommand.CanExecute
        Return _CanExecute(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements Windows.Input.ICommand.Execute
        Try
            If CanExecute(parameter) Then
                ' This call is not awaited, so the menu closes and CanExecuteChanged fires before
                ' the work finishes. A failure inside the work is logged by TryExecuteAsync and
                ' never reaches the Catch below.
                TryExecuteAsync(parameter)

                WPFServiceLocator.ViewWorkspace.MainMenuOpen = False

                RaiseCanExecuteChanged()
            End If
        Catch ex As Exception
            log.Warn(ex, "Command Execution Failed")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 if the pattern matches the Label, Category, LongLabel or ShortLabel, and 0
    ''' otherwise. OrElse stops at the first match.
    ''' </summary>
    Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
        If pattern.MatchUserText(Label) OrElse
                pattern.MatchUserText(Category) OrElse
                pattern.MatchUserText(LongLabel) OrElse
                pattern.MatchUserText(ShortLabel) Then Return 1
        Return 0
    End Function
End Class
