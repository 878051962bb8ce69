''' <summary>
''' Base settings for Cosmos DB access: the connector that serves clients, the target database name,
''' a legacy mode flag, and request and listening delays.
''' </summary>
Public MustInherit Class CosmosDBConfigBase

#Region "Fields"
    Public Connector As ICosmosDBConnector
    Public DatabaseName As String = "todo.service"
    ''' <summary>Delay between the REST-API Calls [ms]</summary>
    Public RequestDelay As Integer = 0
    Public LegacyMode As Boolean = False
    Public ListeningDelay As Integer = 1500

#End Region


#Region "Methods"

#End Region

End Class
