' Builds a personalized mail for each item in Recipients by rendering the template strings of
' MailTemplate against that item, then sends the results one wrapper at a time. GenerateCommand
' runs GenerateExecute, which calls GetMails and then AddMailFromRecipientAsync for each recipient
' in order. Wrappers carrying a CaughtException go to FailedMails, the rest to Mails. Every
' rendered field is prefixed with InitScript and uses ScriptOptions, so both should be set before
' generating. Sending happens through MailWrapper.SendAsync, which reports the outcome as a
' MailSendFeedback with a SendStati value.
Imports System.Collections.ObjectModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.AzureServices.MailClient

Public Class ViewMultiMail(Of T As {ITextScriptable})
    Inherits ViewMultiMailBase

    ''' <summary>
    ''' Holds the unrendered template text, and each field is rendered once per recipient.
    ''' EmailMember may render to several semicolon-separated addresses, which all share the
    ''' rendered RecipientName.
    ''' </summary>
    Public Class ViewMailTemplate
        Public Property Body As String
        Public Property Subject As String
        Public Property RecipientName As String
        Public Property EmailMember As String
        Public Property CCEmail As String
        Public Property CCName As String
        Public Property SenderName As String
        Public Property SenderEmail As String
        Public Property ReplyToEmail As String
    End Class

    Public Class MailWrapper
        Inherits MailWrapperBase

        ''' <summary>
        ''' The recipient item this mail was rendered from, handed back in each MailSendFeedback.
        ''' </summary>
        Public Property SourceObject As T


        Public Async Function SendAsync(Optional ByVal bccTarget As String = "", Optional ByVal bccOnly As Boolean = False) As Task(Of MailSendFeedback)
            Dim bcc As String = ""
            If (bccTarget <> "") Then
                If bccTarget = "Sender" Then
                    bcc = Mail.Sender.Email
                Else
                    bcc = bccTarget
                End If
            End If

            If bccOnly Then
                Mail.BCC = ""
                Mail.Recipients = {New MailContact() With {
                     .Email = bcc
                    }}
            Else
                Mail.BCC = bcc
            End If
            ' A sender whose status is anything but Active stops here with Denied before any send
            ' is attempted, and Sent stays False.
            Dim senderState = Await IsSenderActive(Mail.Sender.Email)
            If senderState <> SenderStatus.Stati.Active Then Return MailSendFeedback.Denied(Me)

            Dim ok = Await SendMail(Mail, False)
            ' Sent is set only when SendMail reports success, so it marks just the mails that
            ' actually went out.
            If ok Then
                Sent = True
                Return MailSendFeedback.Succeeded(Me)
            Else
                Return MailSendFeedback.Failed(Me)

            End If

        End Function

        ''' <summary>
        ''' Result record built only through the three shared factories, because the constructor is
        ''' private. Each factory copies SourceObject and Mail from the wrapper and fixes the
        ''' status.
        ''' </summary>
        Public Class MailSendFeedback

            Private Sub New(ByVal sourceObject As T, mail As MailTemplate, ByVal status As SendStati)
                Me.SourceObject = sourceObject
                Me.Mail = mail
                Me.Status = status
            End Sub

            Public Shared Function Failed(ByVal source As MailWrapper) As MailSendFeedback
                Return New MailSendFeedback(source.SourceObject, source.Mail, SendStati.Faulty)
            End Function

            Public Shared Function Succeeded(ByVal source As MailWrapper) As MailSendFeedback
                Return New MailSendFeedback(source.SourceObject, source.Mail, SendStati.Success)
            End Function
            Public Shared Function Denied(ByVal source As MailWrapper) As MailSendFeedback
                Return New MailSendFeedback(source.SourceObject, source.Mail, SendStati.SenderDenied)
            End Function

            Public Property SourceObject As T

            Public Property Mail As MailTemplate
            Public Property Status As SendStati

        End Class

    End Class

    ''' <summary>
    ''' Send selects the mail for sending and is what TotalCount counts. CaughtException and
    ''' SourceInfo describe a recipient that could not be rendered.
    ''' </summary>
    Public Class MailWrapperBase
        Public Property Send As Boolean = True
        Public Property Sent As Boolean = False

        Public Property Response As Object
        Public Property CaughtException As Exception

        Public Property SourceInfo As String = ""

        Public Property Recipient As String
            Get
                Return String.Join(" und ", Me.Mail.Recipients.Select(Function(R) R.Email))
            End Get
            Set(value As String)
                Mail.Recipients.First.Email = value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes only the first recipient's name, even when EmailMember produced several
        ''' contacts.
        ''' </summary>
        Public Property RecipientName As String
            Get
                Return Mail.Recipients.First.Name
            End Get
            Set(value As String)
                Mail.Recipients.First.Name = value
            End Set
        End Property

        Public Property Mail As MailTemplate

    End Class

    ''' <summary>
    ''' Unknown is the default value and none of the feedback factories produces it.
    ''' </summary>
    Public Enum SendStati
        Unknown = 0
        Success = 1
        SenderDenied = 2
        Faulty = 3
    End Enum

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())
    Public Sub New()

    End Sub


    ''' <summary>
    ''' These options store their values through the inherited Set helper, so bound views are
    ''' notified of changes.
    ''' </summary>
    Private _TestMode As Boolean = False
    Public Property TestMode As Boolean
        Get
            Return _TestMode
        End Get
        Set(value As Boolean)
            [Set](Function() TestMode, _TestMode, value)
        End Set
    End Property

    Private _BCCOnly As Boolean = False
    Public Property BCCOnly As Boolean
        Get
            Return _BCCOnly
        End Get
        Set(value As Boolean)
            [Set](Function() BCCOnly, _BCCOnly, value)
        End Set
    End Property

    Private _BCCRecipient As String
    Public Property BCCRecipient As String
        Get
            Return _BCCRecipient
        End Get
        Set(value As String)
            [Set](Function() BCCRecipient, _BCCRecipient, value)
        End Set
    End Property


    Private _InitScript As String
    ''' <summary>
    ''' Script text wrapped in {{ }} and prepended to every template field before rendering.
    ''' </summary>
    Public Property InitScript As String
        Get
            Return _InitScript
        End Get
        Set(value As String)
            [Set](Function() InitScript, _InitScript, value)
        End Set
    End Property

    Private _AfterScript As String
    Public Property AfterScript As String
        Get
            Return _AfterScript
        End Get
        Set(value As String)
            [Set](Function() AfterScript, _AfterScript, value)
        End Set
    End Property

    Private _SelectedItem As Object
    Public Property SelectedItem As Object
        Get
            Return _SelectedItem
        End Get
        Set(value As Object)
            [Set](Function() SelectedItem, _SelectedItem, value)
        End Set
    End Property


    Private _MailTemplate As ViewMailTemplate
    ''' <summary>
    ''' Created on first read so bindings never see Nothing, and unlike the options above, the
    ''' setter raises no change notification.
    ''' </summary>
    Public Property MailTemplate As ViewMailTemplate
        Get
            If (_MailTemplate Is Nothing) Then _MailTemplate = New ViewMailTemplate()
            Return _MailTemplate
        End Get
        Set(value As ViewMailTemplate)
            _MailTemplate = value
        End Set
    End Property


    Private _Recipients As ObservableCollection(Of ITextScriptable)
    ''' <summary>
    ''' Read-only and lazily created, so callers fill this collection rather than replace it.
    ''' </summary>
    Public ReadOnly Property Recipients As ObservableCollection(Of ITextScriptable)
        Get
            If (_Recipients Is Nothing) Then _Recipients = New ObservableCollection(Of ITextScriptable)()
            Return _Recipients
        End Get
    End Property


    ''' <summary>
    ''' The False argument is the MvvmLight keepTargetAlive flag, not a can-execute condition.
    ''' </summary>
    Private _GenerateCommand As New RelayCommand(AddressOf GenerateExecute, False)
    Public ReadOnly Property GenerateCommand As RelayCommand
        Get
            Return _GenerateCommand
        End Get
    End Property

    Private _ScriptOptions As ScriptOptions
    Public Property ScriptOptions As ScriptOptions
        Get
            Return _ScriptOptions
        End Get
        Set(value As ScriptOptions)
            _ScriptOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Called once per successfully rendered recipient, and the attachments it returns are appended
    ''' to that mail. A Nothing result adds no attachments.
    ''' </summary>
    Public AttachmentCallback As Func(Of ITextScriptable, Task(Of IEnumerable(Of MailTemplate.MailAttachment)))

    ''' <summary>
    ''' Example: InitScript "greet = 'Hallo'" and text "{{greet}} Max" become "{{greet =
    ''' 'Hallo'}}{{greet}} Max", so variables set by the init script are visible in the field.
    ''' </summary>
    Private Function AddInitScript(ByVal s As String) As String
        Dim init = "{{" & InitScript & "}}"
        Return String.Format("{0}{1}", init, s)
    End Function

    ''' <summary>
    ''' The init script is prepended to each field separately, so it runs again for every field
    ''' rendered.
    ''' </summary>
    Private Function ResolveScriban(ByVal subject As ITextScriptable, ByVal text As String) As String
        Return (subject.RenderTextScript(AddInitScript(text), ScriptOptions))
    End Function

    Private Function ResolveMutlipleMailcontacts(ByVal name As String, ByVal mails As String) As IEnumerable(Of MailContact)
        Dim splitted As IEnumerable(Of String) = mails.SplitAndTrim(";", False)
        Dim result As New List(Of MailContact)
        For Each spl In splitted
            result.Add(New MailContact() With {
                       .Name = name,
                       .Email = spl
                    })
        Next
        Return result
    End Function

    Private _Mails As IEnumerable(Of MailWrapper)
    ''' <summary>
    ''' GenerateExecute assigns a deferred query here, so each enumeration, including TotalCount,
    ''' re-filters the generated list.
    ''' </summary>
    Public Property Mails As IEnumerable(Of MailWrapper)
        Get
            If (_Mails Is Nothing) Then _Mails = New List(Of MailWrapper)()

            Return _Mails
        End Get
        Set(value As IEnumerable(Of MailWrapper))
            [Set](Function() Mails, _Mails, value)

        End Set
    End Property


    Private _FailedMails As List(Of MailWrapper)
    Public Property FailedMails As List(Of MailWrapper)
        Get
            If (_FailedMails Is Nothing) Then _FailedMails = New List(Of MailWrapper)()
            Return _FailedMails
        End Get
        Set(value As List(Of MailWrapper))
            [Set](Function() FailedMails, _FailedMails, value)


        End Set
    End Property

    Public ReadOnly Property SendInfo As String
        Get
            ' With 2 sent of 5 selected this reads "Mail 2 von 5 wurde gesendet...".
            Return $"Mail {SentCount} von {TotalCount} wurde gesendet..."
        End Get
    End Property

    Public ReadOnly Property TotalCount As Integer
        Get
            ' Counts only wrappers whose Send flag is set, so unchecking a mail lowers the total.
            Return Mails.Where(Function(mail) mail.Send).Count
        End Get
    End Property

    Private _SentCount As Integer = 0
    Public ReadOnly Property SentCount As Integer
        Get
            Return _SentCount
        End Get
    End Property

    Private _Sending As Boolean = False

    Public ReadOnly Property Sending As Boolean
        Get
            Return _Sending
        End Get
    End Property


    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Return Task.FromResult("MultiMailer")

    End Function

    Protected Overrides Function _GetDisplayIcon() As String
        Return "at"
    End Function

    ''' <summary>
    ''' This is an Async Sub, so exceptions are caught here, and a failure leaves Mails and
    ''' FailedMails unchanged.
    ''' </summary>
    Private Async Sub GenerateExecute()
        Try
            Dim res = Await GetMails()
            Mails = res.Where(Function(M) M.CaughtException Is Nothing)
            FailedMails = res.Where(Function(M) M.CaughtException IsNot Nothing).ToList()

        Catch ex As Exception
            log.Error(ex, "Multimailer could not render Mails", Nothing)
        End Try
    End Sub

    Private Async Function GetMails() As Task(Of IEnumerable(Of MailWrapper))
        Dim result As New List(Of MailWrapper)
        ' Recipients are awaited one after another in collection order. Failures are returned as
        ' wrappers too, so the result has one entry per recipient.
        For Each rec In Recipients
            result.Add(Await AddMailFromRecipientAsync(rec))
        Next
        Return result
    End Function

    Private Async Function AddMailFromRecipientAsync(ByVal rec As ITextScriptable) As Task(Of MailWrapper)
        Dim result As MailWrapper
        Try
            ' The recipient address is rendered first, so an empty one fails the recipient before
            ' any other field is rendered.
            Dim ma = ResolveScriban(rec, MailTemplate.EmailMember)

            'break if email address is empty
            If ma = "" Then Throw (New ArgumentException("Recipient Address is empty"))

            Dim rn = ResolveScriban(rec, MailTemplate.RecipientName)
            Dim sma = ResolveScriban(rec, MailTemplate.SenderEmail)
            Dim sna = ResolveScriban(rec, MailTemplate.SenderName)

            'break if sender has no Email
            If sma = "" Then Throw (New ArgumentException("Sender Address is empty"))

            Dim sender As New MailContact() With {
                    .Email = sma,
                    .Name = sna
            }

            ' Body fills the plain-text part, and CC and ReplyTo are set as single rendered
            ' strings rather than split into contacts.
            Dim template As New MailTemplate

            template.Recipients = (ResolveMutlipleMailcontacts(rn, ma))
            template.Subject = (ResolveScriban(rec, MailTemplate.Subject))
            template.Cc = (ResolveScriban(rec, MailTemplate.CCEmail))
            template.Plain = (ResolveScriban(rec, MailTemplate.Body))
            template.ReplyTo = ResolveScriban(rec, MailTemplate.ReplyToEmail)
            template.Sender = sender

            result = New MailWrapper() With {
                    .Mail = template,
                    .SourceObject = rec
            }
        Catch ex As Exception
            ' A rendering failure becomes a wrapper without a Mail, carrying the exception and the
            ' recipient's ToString, and it later lands in FailedMails.
            log.Warn(ex, "AddMailFromRecipient", Nothing)
            Dim caughtEx = ex
            Return New MailWrapper() With {
                    .CaughtException = caughtEx,
                    .SourceInfo = rec.ToString()
            }
        End Try

        ' Attachments run in their own Try, so a failing callback only logs a warning. The mail
        ' stays in Mails and keeps any attachments added before the failure.
        Try
            If AttachmentCallback IsNot Nothing Then
                Dim callbackResult = Await AttachmentCallback(rec)
                If callbackResult IsNot Nothing Then
                    For Each att In callbackResult
                        result.Mail.MailAttachments.Add(att)
                    Next
                End If
            End If
        Catch ex As Exception
            'caught by attachmentCallback

            log.Warn(ex, "Attachment creation", Nothing)

        End Try
        Return result

    End Function

End Class
