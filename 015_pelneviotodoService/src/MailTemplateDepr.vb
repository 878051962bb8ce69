''' <summary>
''' Saveable mail template record with plain and HTML bodies, a subject and one recipient; it sets
''' ObjectType to "MailTemplate" and returns one constant partition key.
''' </summary>
Public Class MailTemplateDepr
    Inherits pelnevio.Common.DBAccess.CosmosDBSaveableObjectBase

    Public Property PlainTemplate As String
    Public Property HTMLTemplate As String
    Public Property Subject As String
    Public Property RecieverName As String
    Public Property RecieverEmail As String

    Protected Const PK As String = "f67be6c2-5e4c-4b81-a7e5-c45bf688603b"

    Public Sub New()
        ObjectType = "MailTemplate"
    End Sub

    Public Overrides Function _GetPartitionKey() As String
        Return PK
    End Function
End Class
