' Keeps all attachments of one linked document as a single saveable object, with that document's
' ID as both partition key and ID suffix.
Imports pelnevio.Common.DBAccess.CosmosDBAccessProvider

Public Class AttachmentLibrary
    Inherits CosmosDBSaveableObjectBase
    Public Sub New()
        ObjectType = "Attachment"
    End Sub
    Public Sub New(docID As String)
        ObjectType = "Attachment"
        Me._LinkedDocumentID = docID
    End Sub
    ''' <summary>
    ''' With the parameterless constructor this stays Nothing.
    ''' </summary>
    Public Overrides Function _GetPartitionKey() As String
        Return _LinkedDocumentID
    End Function
    ''' <summary>
    ''' Example: docID "d1" gives the ID "att-v2-d1".
    ''' </summary>
    Public Overrides Function _GetNewID() As String
        Return "att-v2-" & _LinkedDocumentID
    End Function
    Dim _LinkedDocumentID As String
    Dim _attachmentsv1 As List(Of AttachmentBase)
    Public Property attachmentsv1 As List(Of AttachmentBase)
        Get
            ' The list is created on first read, so the getter never returns Nothing, even after
            ' Nothing was assigned.
            If _attachmentsv1 Is Nothing Then _attachmentsv1 = New List(Of AttachmentBase)
            Return _attachmentsv1
        End Get
        Set(value As List(Of AttachmentBase))
            _attachmentsv1 = value
        End Set
    End Property
End Class
