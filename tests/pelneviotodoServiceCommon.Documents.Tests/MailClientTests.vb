Imports Mailjet.Client
Imports pelnevio.todoService.Common.AzureServices
Imports pelnevio.todoService.Common.AzureServices.MailClient

''' <summary>
''' Mail through MailClient into the Mailjet replacement's drop folder. MailClient reads the sender
''' list once per process, so the account's settings are made once for this class.
''' </summary>
Public Class MailClientTests

    ''' <summary>
    ''' A folder name unique to this run, so Dropped reads only mails sent by these tests.
    ''' </summary>
    Private Shared ReadOnly DropFolder As String = Path.Combine(Path.GetTempPath(), "mail-drop-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The shared constructor sets MailjetSettings.Current before any test runs. It lists one
    ''' sender with status Active and one with status Inactive.
    ''' </summary>
    Shared Sub New()
        MailjetSettings.Current = New MailjetSettings With {
            .DropFolder = DropFolder,
            .Senders = New List(Of MailjetSettings.SenderEntry) From {
                New MailjetSettings.SenderEntry With {.Email = "office@pelnevio.example", .Status = "Active"},
                New MailjetSettings.SenderEntry With {.Email = "old@pelnevio.example", .Status = "Inactive"}}}
    End Sub

    ''' <summary>
    ''' Builds a mail with one recipient and a plain-text body only. The sender's display name is
    ''' always "Office".
    ''' </summary>
    Private Shared Function Mail(sender As String, subject As String) As MailTemplate
        Return New MailTemplate With {
            .Sender = New MailContact With {.Email = sender, .Name = "Office"},
            .Recipients = {New MailContact With {.Email = "kunde@customer.example", .Name = "Kunde"}},
            .Subject = subject,
            .Plain = "Guten Tag"}
    End Function

    ''' <summary>
    ''' Both tests write into the same folder, so mails are picked out by their Subject text. Before
    ''' anything is sent the folder may not exist, and an empty array is returned.
    ''' </summary>
    Private Shared Function Dropped(subject As String) As String()
        If Not Directory.Exists(DropFolder) Then Return {}
        Return Directory.GetFiles(DropFolder, "*.eml").Select(Function(f) IO.File.ReadAllText(f)).Where(Function(t) t.Contains("Subject: " & subject)).ToArray()
    End Function

    <Fact>
    Public Async Function MailWithAttachmentReplyToAndBccArrivesInDropFolder() As Task
        Dim attachment = Path.GetTempFileName()
        IO.File.WriteAllText(attachment, "Rechnung 42")
        Dim m = Mail("office@pelnevio.example", "Rechnung")
        ' The arguments are the file path, the content type and the name the attachment carries in
        ' the mail.
        m.Attach(attachment, "text/plain", "rechnung.txt")
        m.ReplyTo = "buchhaltung@pelnevio.example"
        m.BCC = "archiv@pelnevio.example"

        Dim sent = Await SendMail(m)

        Assert.True(sent)
        Dim eml = Assert.Single(Dropped("Rechnung"))
        Assert.Contains("kunde@customer.example", eml)
        Assert.Contains("Reply-To: buchhaltung@pelnevio.example", eml)
        Assert.Contains("Bcc: archiv@pelnevio.example", eml)
        Assert.Contains("rechnung.txt", eml)
        ' The attachment is expected base64-encoded inside the .eml, so the test searches for the
        ' base64 form of its UTF-8 bytes.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Rechnung 42")), eml)
    End Function

    <Fact>
    Public Async Function InactiveSenderIsRefused() As Task
        ' The address comes with a display name and is still expected to resolve to the Inactive
        ' entry. An address missing from the list gives Unknown.
        Assert.Equal(SenderStatus.Stati.Inactive, Await IsSenderActive("Old <old@pelnevio.example>"))
        Assert.Equal(SenderStatus.Stati.Unknown, Await IsSenderActive("someone@elsewhere.example"))

        Dim sent = Await SendMail(Mail("old@pelnevio.example", "Abgelehnt"))

        ' The inactive sender makes SendMail return False and leaves no file in the drop folder.
        Assert.False(sent)
        Assert.Empty(Dropped("Abgelehnt"))
    End Function

End Class
