' Builds modal message-box interactions that view models can await, in German. Shared factory
' methods create an instance through base-class helpers and then set BusyFooter to the
' InteractionChoices that serve as its buttons. The confirm helpers pass such an instance to a
' view model's WaitForInteraction and await the chosen InteractionChoice. They then turn that
' choice's ID into a Boolean, a Results value or an IConfirmer callback.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Public Class MessageboxInteractor
    Inherits WPFInteractorBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shows arbitrary content instead of a message. A footerContent other than Nothing is used as
    ''' the footer unchanged; otherwise the footer is a single OK choice.
    ''' </summary>
    Public Shared Function CustomDialog(ByVal title As String, ByVal content As Object, Optional icon As String = "", Optional footerContent As Object = Nothing) As MessageboxInteractor
        Dim result = MakeGenericWithContent(Of MessageboxInteractor)(title, content, icon)
        If footerContent IsNot Nothing Then
            result.BusyFooter = footerContent
        Else
            result.BusyFooter = New InteractionChoices(New InteractionChoices.InteractionChoice() {InteractionChoices.InteractionChoice.OK})
        End If
        Return result
    End Function

    Public Shared Function OkOnly(ByVal title As String, Optional icon As String = "", Optional message As String = "") As MessageboxInteractor
        ' The message and icon go to the base helper, and the footer is assigned only after the
        ' instance exists, so the choices set here override any footer the helper sets.
        Dim result = MakeGenericWithFlowDocument(Of MessageboxInteractor)(title, icon, message)
        result.BusyFooter = New InteractionChoices(New InteractionChoices.InteractionChoice() _
            {InteractionChoices.InteractionChoice.OK})
        Return result
    End Function

    Public Shared Function OkCancel(ByVal title As String, Optional icon As String = "", Optional message As String = "") As MessageboxInteractor
        Dim result = MakeGenericWithFlowDocument(Of MessageboxInteractor)(title, icon, message)
        result.BusyFooter = New InteractionChoices(New InteractionChoices.InteractionChoice() _
            {InteractionChoices.InteractionChoice.OK,
            InteractionChoices.InteractionChoice.Cancel})
        Return result
    End Function

    Public Shared Function YesNoCancel(ByVal title As String, Optional icon As String = "", Optional message As String = "") As MessageboxInteractor
        Dim result = MakeGenericWithFlowDocument(Of MessageboxInteractor)(title, icon, message)
        result.BusyFooter = New InteractionChoices(New InteractionChoices.InteractionChoice() _
            {InteractionChoices.InteractionChoice.Yes,
            InteractionChoices.InteractionChoice.No,
            InteractionChoices.InteractionChoice.Cancel})
        Return result
    End Function

    Public Shared Function YesNo(ByVal title As String, Optional icon As String = "", Optional message As String = "") As MessageboxInteractor
        Dim result = MakeGenericWithFlowDocument(Of MessageboxInteractor)(title, icon, message)
        result.BusyFooter = New InteractionChoices(New InteractionChoices.InteractionChoice() _
            {InteractionChoices.InteractionChoice.Yes,
            InteractionChoices.InteractionChoice.No})
        Return result
    End Function

    ''' <summary>
    ''' ConfirmDirtyClose maps the user's choice onto Yes, No or Cancel from this enum.
    ''' </summary>
    Public Enum Results
        Yes
        No
        Cancel
        Ok
    End Enum

    Public Shared Async Function ConfirmDelete(where As ViewModelBase, Optional objectTitle As String = "") As Task(Of Boolean)
        ' VB string equality treats Nothing as equal to "", so both an omitted and a Nothing title
        ' fall back to the view model's DisplayName.
        If objectTitle = "" Then
            objectTitle = where.DisplayName.Value
        End If
        Dim choice = Await where.WaitForInteraction(MessageboxInteractor.YesNo("Löschen bestätigen", "delete", String.Format("Möchten Sie {0} wirklich löschen?", objectTitle)))
        ' Choices are matched by ID, not by instance, so No and any other choice yield False.
        Return choice.ID = InteractionChoices.InteractionChoice.Yes.ID
    End Function

    Public Shared Async Function ConfirmDirtyClose(where As ViewModelBase, Optional objectTitle As String = "") As Task(Of Results)
        If objectTitle = "" Then
            objectTitle = where.DisplayName.Value
        End If
        Dim choice = Await where.WaitForInteraction(MessageboxInteractor.YesNoCancel("Ungespeicherte Änderungen", "circle-edit-outline", String.Format("Möchten Sie die an {0} vorgenommenen Änderungen speichern?", objectTitle)))
        ' Only the Yes and No IDs map to their own results; Cancel and any other ID become
        ' Results.Cancel, so an unexpected choice never counts as consent to save.
        Select Case choice.ID
            Case InteractionChoices.InteractionChoice.Yes.ID
                Return Results.Yes
            Case InteractionChoices.InteractionChoice.No.ID
                Return Results.No
            Case Else
                Return Results.Cancel
        End Select
    End Function

    Public Shared Async Function Confirm(where As Common.ViewModel.ViewModelBase, subject As Object, callback As IConfirmer.ConfirmationCallback) As Task
        ' The subject's ToString text becomes the message with no icon, so subject must not be
        ' Nothing.
        Dim choice = Await where.WaitForInteraction(MessageboxInteractor.YesNo("Bitte bestätigen", "", subject.ToString))
        Select Case choice.ID
            Case InteractionChoices.InteractionChoice.Yes.ID
                ' The callback runs exactly once after the await, with Confirmed only for Yes and
                ' Denied for everything else.
                callback(IConfirmer.Confirmations.Confirmed)
            Case Else
                callback(IConfirmer.Confirmations.Denied)
        End Select
    End Function

End Class
