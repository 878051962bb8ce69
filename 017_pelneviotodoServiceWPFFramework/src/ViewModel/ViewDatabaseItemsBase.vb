Imports pelnevio.Common.DBAccess

Namespace ViewModel

''' <summary>
''' Abstract base typed to CosmosDBSaveableObjectBase items; only subclasses can construct it.
''' </summary>
Public MustInherit Class ViewDatabaseItemsBase(Of T As CosmosDBSaveableObjectBase)

    Protected Sub New()

    End Sub

End Class

End Namespace
