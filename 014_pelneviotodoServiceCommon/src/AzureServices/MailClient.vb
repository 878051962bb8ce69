' Builds Mailjet send-API messages from a MailTemplate and posts them, and reads the account's DNS
' and sender resources to classify domains and sender addresses. MailTemplate gathers contacts,
' bodies and attachments into the JSON object that SendMail wraps in a Messages array for API
' version 3.1. The domain and sender lists are fetched once with the default v3 client and then
' kept in shared fields, and IsDomainVerified and IsSenderActive read through those caches. Each
' real send appends its response data to the shared DataLog under a lock.
Imports System.IO
Imports Mailjet.Client
Imports Mailjet.Client.Resources
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports NLog


Namespace AzureServices
Public Class MailClient

    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Grows by one JArray per real send and is not trimmed by this class; SendMail locks on this
    ''' list object itself when adding.
    ''' </summary>
    Public Shared DataLog As New List(Of JArray)

    ''' <summary>
    ''' A new client is built on every call; the V3 default serves the DNS and sender queries, while
    ''' SendMail asks for V3_1.
    ''' </summary>
    Private Shared Function GetClient(Optional ByVal version As ApiVersion = ApiVersion.V3) As MailjetClient
        Return New MailjetClient("YOUR_MAILJET_API_KEY", "YOUR_MAILJET_API_SECRET", Nothing) With {
                .Version = version
               }
    End Function

    Public Class DomainStatus

        ''' <summary>
        ''' GetVerifiedDomainsAsync never assigns Unknown; callers only see it from IsDomainVerified
        ''' when no domain name matches.
        ''' </summary>
        Enum VerificationStati
            Unknown
            NotVerified
            SPFOnly
            WithDKIM
        End Enum

        Public Property DomainName As String

        Public Property Status As VerificationStati = VerificationStati.Unknown

        ''' <summary>
        ''' Not assigned anywhere in this class; the DKIM outcome is carried in Status as WithDKIM
        ''' instead.
        ''' </summary>
        Public Property DKIM As Boolean

    End Class

    Public Class SenderStatus

        ''' <summary>
        ''' Unknown comes back from IsSenderActive when neither the exact address nor a wildcard
        ''' domain entry matches.
        ''' </summary>
        Enum Stati
            Unknown
            Inactive
            Active
        End Enum

        Public Property Email As String
        Public Property Status As Stati = Stati.Unknown

    End Class

    Public Class MailContact

        Public Property Name As String
        Public Property Email As String

        ''' <summary>
        ''' Public properties are serialized under their own names, giving {"Name": ..., "Email":
        ''' ...}, the contact shape used for From, To, Cc and Bcc.
        ''' </summary>
        Public Function ToJSON() As JObject
            Return JObject.FromObject(Me)
        End Function

    End Class

    Public Class MailTemplate

        Public Property Subject As String
        Public Property Plain As String = ""
        Public Property HTML As String = ""
        Public Property ReplyTo As String = ""
        Public Property BccContact As List(Of MailContact)
        ''' <summary>
        ''' Single-address shortcut over BccContact: setting "" clears the list so ToJSON omits Bcc,
        ''' any other value replaces the list with one contact, and reading returns the first
        ''' contact's email or "" when the list is Nothing.
        ''' </summary>
        Public Property BCC As String
            Set(value As String)
                If value = "" Then
                    BccContact = Nothing
                Else
                    BccContact = New List(Of MailContact)({New MailContact With {.Email = value}})
                End If
            End Set
            Get
                If BccContact IsNot Nothing Then
                    Return BccContact(0).Email
                End If
                Return ""
            End Get
        End Property
        Public Property CcContact As List(Of MailContact)
        ''' <summary>
        ''' Same single-address mapping as BCC, backed by CcContact.
        ''' </summary>
        Public Property Cc As String
            Set(value As String)
                If value = "" Then
                    CcContact = Nothing
                Else
                    CcContact = New List(Of MailContact)({New MailContact With {.Email = value}})
                End If
            End Set
            Get
                If CcContact IsNot Nothing Then
                    Return CcContact(0).Email
                End If
                Return ""
            End Get
        End Property
        Public Property Recipients As IEnumerable(Of MailContact)
        Public Property Sender As MailContact
        ''' <summary>
        ''' From, To and Subject are always written, so Sender and Recipients must be set first; Cc,
        ''' Bcc, the HTML and text parts, ReplyTo and Attachments are added only when non-empty, so
        ''' empty strings never reach the request.
        ''' </summary>
        Public Function ToJSON() As JObject
            Dim m As New JObject
            m.Add("From", Sender.ToJSON)
            m.Add("To", JArray.FromObject(Recipients))
            m.Add("Subject", Subject)
            With m
                If CcContact IsNot Nothing Then .Add("Cc", JArray.FromObject(CcContact))
                If BccContact IsNot Nothing Then .Add("Bcc", JArray.FromObject(BccContact))
                If HTML <> "" Then .Add("HTMLPart", JToken.FromObject(HTML))
                If Plain <> "" Then .Add("TextPart", JToken.FromObject(Plain))
                ' ReplyTo holds a bare address and is sent as {"Email": ReplyTo} without a name.
                If ReplyTo <> "" Then .Add("ReplyTo", New JObject From {{"Email", ReplyTo}})
                ' The MailAttachments getter creates the list on demand, so this check never meets
                ' Nothing.
                If MailAttachments.Count > 0 Then
                    Dim fa As New JArray
                    For Each att In MailAttachments
                        fa.Add(att.ToJSON)
                    Next
                    .Add("Attachments", fa)
                End If
            End With
            Return m
        End Function

        ''' <summary>
        ''' The file is read into memory right away by the FilePath setter, so a missing file throws
        ''' here rather than at send time; with no name given, "C:\out\report.pdf" is attached as
        ''' "report.pdf".
        ''' </summary>
        Public Sub Attach(filePath As String, contentType As String, Optional attachmentName As String = "")
            If attachmentName = "" Then attachmentName = Path.GetFileName(filePath)
            MailAttachments.Add(New MailAttachment With {.ContentType = contentType, .FileName = attachmentName, .FilePath = filePath})
        End Sub

        Private _MailAttachments As List(Of MailAttachmentBase)
        Public ReadOnly Property MailAttachments As List(Of MailAttachmentBase)
            Get
                If _MailAttachments Is Nothing Then _MailAttachments = New List(Of MailAttachmentBase)
                Return _MailAttachments
            End Get
        End Property

        Public Class MailAttachmentBase

            Public Property FileName As String
            Public Property ContentType As String
            ''' <summary>
            ''' The Base64 text is recomputed from Content on every call; Convert.ToBase64String
            ''' throws ArgumentNullException if Content was never set.
            ''' </summary>
            Public Function ToJSON() As JObject
                Dim res As New JObject
                res.Add("Filename", FileName)
                res.Add("ContentType", ContentType)
                res.Add("Base64Content", GetBase64)
                Return res
            End Function

            ''' <summary>
            ''' Settable directly, so an attachment can be built from bytes already in memory
            ''' without going through a file.
            ''' </summary>
            Public Property Content As Byte()

            Protected Function GetBase64() As String
                Return Convert.ToBase64String(Content)
            End Function

        End Class

        Public Class MailAttachment
            Inherits MailAttachmentBase
            Private _FilePath As String
            ''' <summary>
            ''' Assigning a path loads the whole file into Content at once; later changes to the
            ''' file are not seen.
            ''' </summary>
            Public Property FilePath As String
                Set(value As String)
                    Me._FilePath = value
                    Content = File.ReadAllBytes(Me._FilePath)
                End Set
                Get
                    Return Me._FilePath
                End Get
            End Property
        End Class


    End Class

    ''' <summary>
    ''' In test mode the message JSON is only logged and True is returned without calling the API;
    ''' otherwise one message is posted and the result reflects just the HTTP status, not any
    ''' per-message status inside the response data.
    ''' </summary>
    Public Shared Async Function SendMail(mail As MailTemplate, Optional testOnly As Boolean = False) As Task(Of Boolean)
        If DebugSettings.OnlyTestEmailSending OrElse testOnly Then
            log.Debug(mail.ToJSON.ToString, Nothing)

            Return True
        Else
            Dim client = GetClient(ApiVersion.V3_1)
            Dim msg = mail.ToJSON
            log.Debug(msg.ToString, Nothing)
            Dim req = New MailjetRequest() With {
                .Resource = Send.Resource
            }.Property(Send.Messages, New JArray From {msg})
            Dim res = Await client.PostAsync(req)
            Dim d = res.GetData
            ' Several sends may finish at once, and List(Of T) does not support concurrent Add,
            ' hence the lock.
            SyncLock DataLog
                DataLog.Add(d)
            End SyncLock
            log.Debug(d.ToString, Nothing)
            Return res.IsSuccessStatusCode
        End If
    End Function

    Private Shared _VerifiedDomains As List(Of DomainStatus)

    Public Shared Async Function GetVerifiedDomainsAsync() As Task(Of List(Of DomainStatus))
        ' Fetched only on the first call; later calls return the same cached list, so account
        ' changes made afterwards are not seen.
        If _VerifiedDomains Is Nothing Then
            Dim domains As New List(Of DomainStatus)
            Dim client = GetClient
            Dim req = New MailjetRequest() With {
                .Resource = Dns.Resource
            }
            Dim res = Await client.GetAsync(req)
            Dim d = res.GetData
            For Each m In d
                Dim ds As New DomainStatus
                ds.DomainName = m.Value(Of String)("Domain")
                ' SPF OK plus DKIM OK gives WithDKIM, SPF OK alone gives SPFOnly, and any other or
                ' missing SPFStatus gives NotVerified whatever DKIM says.
                If m.Value(Of String)("SPFStatus") = "OK" Then
                    If m.Value(Of String)("DKIMStatus") = "OK" Then
                        ds.Status = DomainStatus.VerificationStati.WithDKIM
                    Else
                        ds.Status = DomainStatus.VerificationStati.SPFOnly
                    End If
                Else
                    ds.Status = DomainStatus.VerificationStati.NotVerified
                End If
                domains.Add(ds)
            Next
            _VerifiedDomains = domains
        End If
        Return _VerifiedDomains
    End Function

    Private Shared _VerifiedSenders As List(Of SenderStatus)

    Public Shared Async Function GetVerifiedSendersAsync() As Task(Of List(Of SenderStatus))
        If _VerifiedSenders Is Nothing Then
            Dim senders As New List(Of SenderStatus)
            Dim client = GetClient
            Dim req = New MailjetRequest() With {
                .Resource = Sender.Resource
            }
            Dim res = Await client.GetAsync(req)
            Dim d = res.GetData
            For Each m In d
                Dim ds As New SenderStatus
                ds.Email = m.Value(Of String)("Email")
                ' Only the exact text "Active" counts; any other or missing status is recorded as
                ' Inactive.
                If m.Value(Of String)("Status") = "Active" Then
                    ds.Status = SenderStatus.Stati.Active
                Else
                    ds.Status = SenderStatus.Stati.Inactive
                End If
                senders.Add(ds)
            Next
            _VerifiedSenders = senders
        End If
        Return _VerifiedSenders
    End Function

    Public Shared Async Function IsDomainVerified(domain As String) As Task(Of DomainStatus.VerificationStati)
        Dim l = Await GetVerifiedDomainsAsync
        ' Domain names are compared exactly, case included, against the Domain values returned by
        ' the API.
        Dim d = l.Find(Function(e) e.DomainName = domain)
        If d IsNot Nothing Then
            Return d.Status
        End If
        Return DomainStatus.VerificationStati.Unknown
    End Function

    Public Shared Async Function IsSenderActive(senderMail As String) As Task(Of SenderStatus.Stati)
        Dim a = New Net.Mail.MailAddress(senderMail)
        Dim l = Await GetVerifiedSendersAsync
        Dim e = l.Find(Function(d) d.Email.ToLower = a.Address.ToLower)
        If e IsNot Nothing Then Return e.Status
        e = l.Find(Function(d) d.Email.ToLower = "*@" & a.Host.ToLower)
        If e IsNot Nothing Then Return e.Status
        Return SenderStatus.Stati.Unknown
    End Function

End Class

End Namespace
