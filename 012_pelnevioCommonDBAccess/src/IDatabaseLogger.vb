Imports System.Net

''' <summary>
''' Interface to hide the an other imLogging project for CosmosDB
''' </summary>
Public Interface IDatabaseLogger
    ''' <summary>
    ''' Logging the request status codes and results to Azure Insigts
    ''' </summary>
    ''' <param name="statuscode">Given http status and request execution results</param>
    Sub CountRequest(statuscode As HttpStatusCode)
End Interface
