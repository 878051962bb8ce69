''' <summary>
''' Base for session records: id has no generated default, and every instance starts with the same
''' fixed session type and partition key in _INF.
''' </summary>
Public MustInherit Class SessionInfoBase


#Region "Fields"

  Private _id As String

#End Region

#Region "Constructors"

  Public Sub New()
  End Sub

#End Region

#Region "Properties"

  Public Property id As String
    Get
      Return _id
    End Get
    Set(value As String)
      _id = value
    End Set
  End Property

  Public Property _INF As New MinimalMetaInfo() With {.ObjectType = "SessionInfo",
      .PartitionKey = "_SessionsMeta"}

#End Region


End Class
