' Builds busy overlays that report progress: indeterminate, exact with progress the caller sets,
' or driven by a bulk task executer. The RunTasks factories create a BulkTaskExecuter whose
' callback is this instance's Progress method. That method updates TotalProgress and the header
' text through the stored template, and can also pass each item's data to a reporter the caller
' supplies. Callers reach the executer through the TaskExecuter property.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Public Class ProgressInteractor
    Inherits WPFInteractorBase

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())
    Private _ProgressTemplate As String

    Private _TaskExecuter As BulkTaskExecuterBase
    Private _DataReporter As Action(Of Object)

    Public Sub New()

    End Sub

    Private Sub AddCancelButton()
        ' Replaces the busy footer with a choice set that holds only Cancel.
        Me.BusyFooter = New InteractionChoices(New InteractionChoices.InteractionChoice() {InteractionChoices.InteractionChoice.Cancel})
    End Sub

    ''' <summary>
    ''' Indeterminate mode shows activity without a known amount of work, so no TotalProgress is set.
    ''' </summary>
    Public Shared Function Indeterminate(title As String, Optional icon As String = "", Optional message As String = "", Optional canCancel As Boolean = False) As ProgressInteractor
        Dim inte = MakeGenericWithFlowDocument(Of ProgressInteractor)(title, icon, message)
        inte.ReportsProgress = ProgressReporting.Indeterminate

        If canCancel Then inte.AddCancelButton()

        Return inte
    End Function

    Public Shared Function Exact(title As String, Optional icon As String = "", Optional message As String = "", Optional canCancel As Boolean = False) As ProgressInteractor
        Dim inte = MakeGenericWithFlowDocument(Of ProgressInteractor)(title, icon, message)
        inte.ReportsProgress = ProgressReporting.Exact
        inte.TotalProgress = 0

        If canCancel Then inte.AddCancelButton()

        Return inte
    End Function

    Private Shared Function MakeProgressReporter(progressInfoTemplate As String, prepareMessage As String, icon As String, message As String, canCancel As Boolean) As ProgressInteractor
        Dim inte = MakeGenericWithFlowDocument(Of ProgressInteractor)(prepareMessage, icon, message)
        ' The template is a composite format string: {0} gets run, {1} total and {2} failed, as
        ' passed to Progress.
        inte._ProgressTemplate = progressInfoTemplate
        inte.ReportsProgress = ProgressReporting.Exact
        ' Starting at zero makes the first Progress call always take the update branch, whatever
        ' its ratio.
        inte.TotalProgress = 0

        If canCancel Then inte.AddCancelButton()

        Return inte
    End Function

    Public Shared Function RunTasks(progressInfoTemplate As String, prepareMessage As String, Optional icon As String = "", Optional message As String = "", Optional canCancel As Boolean = False) As ProgressInteractor
        Dim inte = MakeProgressReporter(progressInfoTemplate, prepareMessage, icon, message, canCancel)
        ' AddressOf binds the executer's callback to this particular interactor, so reports reach
        ' its own header and bar.
        inte._TaskExecuter = New BulkTaskExecuter(AddressOf inte.Progress)

        Return inte
    End Function

    Public Shared Function RunTasks(Of TData)(progressInfoTemplate As String, prepareMessage As String, dataReporter As Action(Of Object), Optional icon As String = "", Optional message As String = "", Optional canCancel As Boolean = False) As ProgressInteractor
        Dim inte = MakeProgressReporter(progressInfoTemplate, prepareMessage, icon, message, canCancel)
        ' The generic executer variant is paired with the data reporter, which receives each
        ' reported data object.
        inte._TaskExecuter = New BulkTaskExecuter(Of TData)(AddressOf inte.Progress)
        inte._DataReporter = dataReporter

        Return inte
    End Function

    Private Sub Progress(run As Integer, failed As Integer, total As Integer, data As Object)
        ' With Integer operands, / yields a Double, e.g. 3 / 40 = 0.075; a total of zero gives NaN
        ' or Infinity instead of throwing.
        Dim newProgress = run / total

        ' Updates are throttled: while the shown value is above zero, a change is applied only
        ' when it rises by more than 0.1. For example, with 0.25 shown, 0.33 is skipped and 0.36
        ' is applied.
        If Me.TotalProgress = 0 OrElse newProgress - Me.TotalProgress > 0.1 Then
            Me.TotalProgress = newProgress
            Me.BusyHeader.Content = String.Format(_ProgressTemplate, run, total, failed)
        End If

        ' The data reporter runs on every call, not only on the throttled display updates.
        If _DataReporter IsNot Nothing Then _DataReporter(data)
    End Sub

    Public ReadOnly Property TaskExecuter As BulkTaskExecuterBase
        Get
            Return _TaskExecuter
        End Get
    End Property
End Class
