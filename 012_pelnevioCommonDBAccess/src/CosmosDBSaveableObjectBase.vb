''' <summary>
''' Base for objects stored in Cosmos DB that create their metadata and id on demand: _INF is built
''' on first read from the subclass's partition key and ObjectType, and id receives a new GUID
''' whenever empty.
''' </summary>
Public MustInherit Class CosmosDBSaveableObjectBase


#Region "Fields"

  Private _FieldINF As MinimalMetaInfo
  Private _id As String

#End Region

#Region "Properties"


  Protected ObjectType As String = "Generic"

  Public MustOverride Function _GetPartitionKey() As String

  Public Property _INF As MinimalMetaInfo
    Get
      ' ObjectType is copied only on this first read, so later changes to it leave existing
      ' metadata unchanged.
      If _FieldINF Is Nothing Then
        _FieldINF = New MinimalMetaInfo() With {
          .PartitionKey = _GetPartitionKey(),
          .ObjectType = Me.ObjectType
        }
      End If
      Return _FieldINF
    End Get
    Set(value As MinimalMetaInfo)
      _FieldINF = value
    End Set
  End Property

  Public Property id As String
    Get

      ' Nothing and an empty string both count as empty here, so an id set to either is replaced
      ' on the next read.
      If _id = "" Then
        _id = _GetNewID()
      End If

      Return _id
    End Get
    Set(value As String)
      _id = value
    End Set
  End Property

  Public Overridable Function _GetNewID() As String

    Return Guid.NewGuid.ToString
  End Function

#End Region

End Class
