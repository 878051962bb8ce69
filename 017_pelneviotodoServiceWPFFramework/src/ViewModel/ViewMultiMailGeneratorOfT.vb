' Drives a WPF wizard that sends one templated email per source item. Choosing a template in
' SelectedTemplate rebuilds MultiMailer from the template's fields and adds every subject as a
' recipient. Entering the wizard page named "_PageOutbox" generates the mails, so a template must
' already be chosen by then. SendNowCommand sends each mail marked for sending, one after another,
' routes each feedback to the UI thread, then shows the count and closes the wizard.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel


Namespace ViewModel
Partial Public Class ViewMultiMailGenerator(Of T As ITextScriptable)
	Inherits ViewScribanGeneratorBase(Of T)

  Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

  ''' <summary>
  ''' Created on first access and emptied at the start of every send run, so it only reflects the
  ''' latest run.
  ''' </summary>
  Private _MailLog As System.Collections.ObjectModel.ObservableCollection(Of pelnevio.Common.WPFControls.ViewMultiMail(Of T).MailWrapper.MailSendFeedback)
  Public ReadOnly Property MailLog As System.Collections.ObjectModel.ObservableCollection(Of pelnevio.Common.WPFControls.ViewMultiMail(Of T).MailWrapper.MailSendFeedback)
    Get
      If _MailLog Is Nothing Then
        _MailLog = New System.Collections.ObjectModel.ObservableCollection(Of pelnevio.Common.WPFControls.ViewMultiMail(Of T).MailWrapper.MailSendFeedback)
      End If
      Return _MailLog
    End Get
  End Property

  Private _SelectedTemplate As ViewEmailTemplate
  Public Property SelectedTemplate As ViewEmailTemplate
    Get
      Return _SelectedTemplate
    End Get
    Set(value As ViewEmailTemplate)
      ' The template is prepared again only when Set reports a real change, so assigning the same
      ' template does not rebuild the mailer.
      If [Set](Of ViewEmailTemplate)(Function() SelectedTemplate, _SelectedTemplate, value) Then
        TryPrepareTemplate()
      End If
    End Set
  End Property

  Public Shared DefaultBccEmail As String

	Public Sub New(sourceItems As IEnumerable(Of T))
    MyBase.New(sourceItems)
  End Sub

  ''' <summary>
  ''' Resolved from the service locator on every read rather than cached here.
  ''' </summary>
  Public ReadOnly Property Templates As EmailTemplateLibrary
    Get
      Return TodoServiceLocator.GetService(Of EmailTemplateLibrary)()
    End Get
  End Property

  Private _MultiMailer As pelnevio.Common.WPFControls.ViewMultiMail(Of T)
	Public Overloads Property MultiMailer As pelnevio.Common.WPFControls.ViewMultiMail(Of T)
		Get
			Return _MultiMailer
		End Get
		Set(value As pelnevio.Common.WPFControls.ViewMultiMail(Of T))
			[Set](Of pelnevio.Common.WPFControls.ViewMultiMail(Of T))(Function() MultiMailer, _MultiMailer, value)
		End Set
	End Property

	''' <summary>
	''' VB treats a Nothing string as equal to "", so an unset SenderName also falls through. With a
	''' logged-in user, the result is a Scriban expression that is rendered later per mail, not a
	''' literal name.
	''' </summary>
	Private Function GetSenderName() As String
		If Not SelectedTemplate.Target.WrappedObject.SenderName = "" Then
      Return SelectedTemplate.Target.WrappedObject.SenderName
    ElseIf WPFServiceLocator.CustomerObjects.User.Value Is Nothing Then
      Return TodoServiceLocator.ModelProvider.Definition.DefaultSenderName
    Else
      Return "{{_u.Vorname}} {{_u.Nachname}}"
		End If
	End Function

  ''' <summary>
  ''' Same precedence as the sender name, but without the user check: the template value first,
  ''' otherwise the model default.
  ''' </summary>
  Private Function GetSenderEmail() As String
    If Not SelectedTemplate.Target.WrappedObject.SenderEmail = "" Then
      Return SelectedTemplate.Target.WrappedObject.SenderEmail
    Else
      Return TodoServiceLocator.ModelProvider.Definition.DefaultSenderEmail
    End If
  End Function

  ''' <summary>
  ''' An empty ReplyTo falls back to the default sender address, so replies go to the sender.
  ''' </summary>
  Private Function GetReplyToEmail() As String
    If Not SelectedTemplate.Target.WrappedObject.ReplyTo = "" Then
      Return SelectedTemplate.Target.WrappedObject.ReplyTo
		Else
      Return TodoServiceLocator.ModelProvider.Definition.DefaultSenderEmail
		End If
	End Function

  ''' <summary>
  ''' A new mailer replaces the old one instead of being mutated, so Set raises a change
  ''' notification and bound views pick up the new instance. InitScript goes both to this generator
  ''' and to the mailer.
  ''' </summary>
  Protected Overrides Sub _PrepareTemplate()
    Me.InitScript = SelectedTemplate.Target.WrappedObject.InitScript
    MultiMailer = New pelnevio.Common.WPFControls.ViewMultiMail(Of T) With {.MailTemplate = New pelnevio.Common.WPFControls.ViewMultiMail(Of T).ViewMailTemplate() With {
        .Body = SelectedTemplate.Target.WrappedObject.EmailBody,
        .EmailMember = SelectedTemplate.Target.WrappedObject.EmailRecipient,
        .RecipientName = SelectedTemplate.Target.WrappedObject.RecipientName,
        .CCEmail = SelectedTemplate.Target.WrappedObject.EmailCarbonCopy,
        .CCName = SelectedTemplate.Target.WrappedObject.CarbonCopyName,
        .Subject = SelectedTemplate.Target.WrappedObject.EmailSubject,
        .SenderEmail = GetSenderEmail(),
        .ReplyToEmail = GetReplyToEmail(),
        .SenderName = GetSenderName()},
        .InitScript = SelectedTemplate.Target.WrappedObject.InitScript,
        .ScriptOptions = GetOptions(False),
        .BCCRecipient = TodoServiceLocator.ModelProvider.Definition.DefaultBccEmail,
        .AfterScript = SelectedTemplate.Target.WrappedObject.AfterScript
        }
    ' Recipients come from the base class's Subjects, one per source item.
    For Each sub0 In Subjects()
      MultiMailer.Recipients.Add(sub0)
    Next
  End Sub

	Private _CurrentWizardPage As Xceed.Wpf.Toolkit.WizardPage
	Public Property CurrentWizardPage As Xceed.Wpf.Toolkit.WizardPage
		Get
			Return _CurrentWizardPage
		End Get
		Set(value As Xceed.Wpf.Toolkit.WizardPage)
			' Because AndAlso short-circuits, mails are generated only when the page actually
			' changes to the outbox page.
			If [Set](Of Xceed.Wpf.Toolkit.WizardPage)(Function() CurrentWizardPage, _CurrentWizardPage, value) AndAlso CurrentWizardPage.Name = "_PageOutbox" Then
				MultiMailer.GenerateCommand.Execute(Nothing)
			End If
		End Set
	End Property


	''' <summary>
	''' The second argument is MvvmLight's keepTargetAlive. False means the command keeps only a
	''' weak reference to its handler.
	''' </summary>
	Private _SendNowCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SendNowExecute, False)
	Public ReadOnly Property SendNowCommand As System.Windows.Input.ICommand
		Get
			Return _SendNowCommand
		End Get
	End Property

	''' <summary>
	''' Async Sub is used because an ICommand handler cannot return a Task.
	''' </summary>
	Private Async Sub SendNowExecute()
    Await SendAllEmails()
  End Sub

	Private _AfterSendingTasks As pelnevio.Common.Utilities.BulkTaskExecuter
	''' <summary>
	''' Mails are awaited one at a time, not in parallel. Each result is dispatched to the UI
	''' thread, because the continuation after an await may run off it.
	''' </summary>
	Private Async Function SendAllEmails() As Task
    MailLog.Clear()
    _AfterSendingTasks = New pelnevio.Common.Utilities.BulkTaskExecuter

    ' The indeterminate progress display stays up until every selected mail has been attempted.
    Using AsyncInteraction(ProgressInteractor.Indeterminate("Emails werden gesendet", "email-send-outline", "Einen Augenblick Bitte...", False), Nothing)

      For Each Mai As pelnevio.Common.WPFControls.ViewMultiMail(Of T).MailWrapper In MultiMailer.Mails.Where(Function(m) m.Send)
        Dim fb = Await Mai.SendAsync(MultiMailer.BCCRecipient, MultiMailer.BCCOnly)
        GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(Sub() SentEmailFeedback(fb))
      Next
    End Using

    ' Closing waits until the user confirms the message box.
    Using r = AsyncInteraction(MessageboxInteractor.OkOnly($"{SentCount} Emails wurden gesendet", "email-check-outline", "Der Assistent wird nun geschlossen."), Nothing)
      Await r.BusyContent.GetInteractionResultAsync()
      CloseCommand.Execute(Nothing)
    End Using
  End Function

  ''' <summary>
  ''' Starts at zero and is reported in the completion message.
  ''' </summary>
  Private _SentCount As Integer = 0
  Public ReadOnly Property SentCount As Integer
    Get
      Return _SentCount
    End Get
  End Property
End Class
End Namespace
