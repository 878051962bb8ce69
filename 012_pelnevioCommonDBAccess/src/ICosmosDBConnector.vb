Imports Microsoft.Azure.Documents.Client

''' <summary>
''' The interface abstraction for the async connection logic.
''' </summary>
Public Interface ICosmosDBConnector
    ''' <summary>
    ''' Returns the unique Endpoint
    ''' </summary>
    ReadOnly Property Endpoint As Uri
    ''' <summary>
    ''' Connect or create a new client to the given endpoint using the Cosmos Client
    ''' </summary>
    ''' <returns></returns>
    Function ServeClientAsync() As Threading.Tasks.Task(Of DocumentClient)
    ''' <summary>
    ''' Disconnect the client from the Endpoint
    ''' </summary>
    Sub Disconnect()
End Interface
