Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common

Public Class ViewMultiMailTests

    ''' <summary>
    ''' The template placeholders {{name}} and {{email}} read these two members of each recipient.
    ''' </summary>
    Private Shared Function Recipient(name As String, email As String) As TextTemplate.InstantScriptable
        Dim r As New TextTemplate.InstantScriptable()
        r("name") = name
        r("email") = email
        Return r
    End Function

    Private Shared Function NewMailer() As ViewMultiMail(Of TextTemplate.InstantScriptable)
        Dim mailer As New ViewMultiMail(Of TextTemplate.InstantScriptable)()
        ' The init script defines greeting, so the subject "{{greeting}} {{name}}" renders as
        ' "Hallo Anna".
        mailer.InitScript = "greeting = 'Hallo'"
        mailer.MailTemplate = New ViewMultiMail(Of TextTemplate.InstantScriptable).ViewMailTemplate With {
            .EmailMember = "{{email}}",
            .RecipientName = "{{name}}",
            .SenderEmail = "office@example.org",
            .SenderName = "Büro",
            .Subject = "{{greeting}} {{name}}",
            .Body = "Liebe(r) {{name}}, ..."
        }
        Return mailer
    End Function

    <Fact>
    Public Sub Generate_RendersOneMailPerRecipient_AndFailsTheOneWithoutAddress()
        Dim mailer = NewMailer()
        ' Anna's field holds two addresses separated by "; ", which become two recipients, both
        ' named Anna.
        mailer.Recipients.Add(Recipient("Anna", "anna@example.org; anna.privat@example.org"))
        ' Ben's empty address makes his mail fail with an ArgumentException and no Mail, so
        ' Carla's mail becomes mails(1).
        mailer.Recipients.Add(Recipient("Ben", ""))
        mailer.Recipients.Add(Recipient("Carla", "carla@example.org"))

        mailer.GenerateCommand.Execute(Nothing)

        Dim mails = mailer.Mails.ToList()
        Assert.Equal(2, mails.Count)
        Assert.Equal("Hallo Anna", mails(0).Mail.Subject)
        Assert.Equal({"anna@example.org", "anna.privat@example.org"}, mails(0).Mail.Recipients.Select(Function(c) c.Email).ToArray())
        Assert.All(mails(0).Mail.Recipients, Sub(c) Assert.Equal("Anna", c.Name))
        Assert.Equal("office@example.org", mails(0).Mail.Sender.Email)
        Assert.Equal("Liebe(r) Carla, ...", mails(1).Mail.Plain)

        Dim failed = Assert.Single(mailer.FailedMails)
        Assert.IsType(Of ArgumentException)(failed.CaughtException)
        Assert.Null(failed.Mail)
    End Sub

    <Fact>
    Public Sub Generate_FailsEveryMail_WhenTheSenderAddressRendersEmpty()
        Dim mailer = NewMailer()
        ' Neither the recipient nor the init script defines sender, so the sender address renders
        ' empty and the mail fails with "Sender Address is empty".
        mailer.MailTemplate.SenderEmail = "{{sender}}"
        mailer.Recipients.Add(Recipient("Anna", "anna@example.org"))

        mailer.GenerateCommand.Execute(Nothing)

        Assert.Empty(mailer.Mails)
        Assert.Equal("Sender Address is empty", Assert.Single(mailer.FailedMails).CaughtException.Message)
    End Sub
End Class
