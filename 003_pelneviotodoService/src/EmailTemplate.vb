''' <summary>
''' Database document for an e-mail template, whose subject, body, recipient, copy, sender, reply-to
''' and script texts live in the nested Data object. The shared constructor sets the definition
''' identifier "EmailTemplate" before registering, because Register throws while that identifier is
''' empty. Data.GetDefinitionName returns the shared DefinitionIdentifier of
''' GenericDBDocumentBase(Of EmailTemplate.Data), so the full definition ID becomes
''' "#GENERIC#EmailTemplate". That is the name InternalDBDocument.FindTypeByTypeName maps back to
''' Data. Every setter goes through the MvvmLight [Set] helper, which assigns the field and raises
''' PropertyChanged only when the value changes.
''' </summary>
Public Class EmailTemplate
    Inherits GenericDBDocumentBase(Of EmailTemplate.Data)

    Public Sub New(id As String)
        ' Creating the instance runs the shared constructor first, so the definition ID read by
        ' the base constructor already carries "EmailTemplate". It comes from that shared value,
        ' not from id.
        MyBase.New(New EmailTemplate.Data)
        _defID = id
    End Sub

    Public Class Data
        Inherits GenericCustomerObjectBase

        ''' <summary>
        ''' Subject, body, recipient and carbon copy start as empty strings. The other fields start
        ''' as Nothing.
        ''' </summary>
        Private _EmailSubject As String = ""
        Private _EmailBody As String = ""
        Private _EmailRecipient As String = ""
        Private _RecipientName As String
        Private _EmailCarbonCopy As String = ""
        Private _CarbonCopyName As String
        Private _InitScript As String
        Private _AfterScript As String
        Private _ReplyTo As String
        Private _SenderName As String
        Private _SenderEmail As String

        Public Overrides Function GetDefinitionName() As String
            ' Resolves to the shared field of the closed generic base, which is set only by
            ' EmailTemplate's shared constructor.
            Return DefinitionIdentifier
        End Function

        Public Property EmailSubject As String
            Get
                Return _EmailSubject
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.EmailSubject, _EmailSubject, value)
            End Set
        End Property

        Public Property EmailBody As String
            Get
                Return _EmailBody
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.EmailBody, _EmailBody, value)
            End Set
        End Property

        Public Property EmailRecipient As String
            Get
                Return _EmailRecipient
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.EmailRecipient, _EmailRecipient, value)
            End Set
        End Property

        Public Property RecipientName As String
            Get
                Return _RecipientName
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.RecipientName, _RecipientName, value)
            End Set
        End Property

        Public Property EmailCarbonCopy As String
            Get
                Return _EmailCarbonCopy
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.EmailCarbonCopy, _EmailCarbonCopy, value)
            End Set
        End Property

        Public Property CarbonCopyName As String
            Get
                Return _CarbonCopyName
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.CarbonCopyName, _CarbonCopyName, value)
            End Set
        End Property

        Public Property InitScript As String
            Get
                Return _InitScript
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.InitScript, _InitScript, value)
            End Set
        End Property

        Public Property AfterScript As String
            Get
                Return _AfterScript
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.AfterScript, _AfterScript, value)
            End Set
        End Property

        Public Property ReplyTo As String
            Get
                Return _ReplyTo
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.ReplyTo, _ReplyTo, value)
            End Set
        End Property

        Public Property SenderName As String
            Get
                Return _SenderName
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.SenderName, _SenderName, value)
            End Set
        End Property

        Public Property SenderEmail As String
            Get
                Return _SenderEmail
            End Get
            Set(value As String)
                [Set](Of String)(Function() Me.SenderEmail, _SenderEmail, value)
            End Set
        End Property

    End Class

    Private _defID As String
    Shared Sub New()
        ' The static field belongs to this closed generic type only, so other document types keep
        ' their own identifier.
        GenericDBDocumentBase(Of EmailTemplate.Data).DefinitionIdentifier = "EmailTemplate"
        ' Registers EmailTemplate in the customer-wide register and Data in this base type's own
        ' register, both under "EmailTemplate".
        GenericDBDocumentBase(Of EmailTemplate.Data).Register(Of EmailTemplate, EmailTemplate.Data)(GenericCustomerObjectBase.TypeRegister)
    End Sub
End Class
