Imports System.Configuration

''' <summary>
''' Where the program's Cosmos DB account is (endpoint, master key, database name) and the Azure
''' Blob Storage account of the attachments. Each is a setting: the appSetting of that name, else
''' the environment variable, else the default, which points at this machine's stand-ins (the Cosmos
''' DB stand-in stubs/cosmosdb at https://127.0.0.1:8081/ with its default key and database
''' "todo.service"; for storage, azurite's development account on 127.0.0.1).
''' </summary>
Public Class FrameworkConfig

    Private Const StandInEndpoint As String = "https://127.0.0.1:8081/"
    Private Const StandInKey As String = "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz"
    Private Const StandInDatabase As String = "todo.service"
    Private Const StandInStorage As String = "UseDevelopmentStorage=true"
    Private Const StandInTodoService As String = "http://127.0.0.1:5710/"

    Private Shared Function Setting(appSetting As String, environmentVariable As String, defaultValue As String) As String
        Dim value As String = ConfigurationManager.AppSettings(appSetting)
        If String.IsNullOrWhiteSpace(value) Then value = Environment.GetEnvironmentVariable(environmentVariable)
        If String.IsNullOrWhiteSpace(value) Then value = defaultValue
        Return value
    End Function

    ''' <summary>
    ''' appSetting CosmosDBEndpoint, environment COSMOSDB_ENDPOINT.
    ''' </summary>
    Public Shared ReadOnly Property ServiceEndpointURI As String
        Get
            Return Setting("CosmosDBEndpoint", "COSMOSDB_ENDPOINT", StandInEndpoint)
        End Get
    End Property

    ''' <summary>
    ''' The todo web service (login, projects, tokens): appSetting TodoServiceUrl, environment
    ''' TODOSERVICE_URL; by default this machine's stand-in (stubs/todoservice).
    ''' </summary>
    Public Shared ReadOnly Property TodoServiceURL As String
        Get
            Return Setting("TodoServiceUrl", "TODOSERVICE_URL", StandInTodoService)
        End Get
    End Property

    ''' <summary>
    ''' appSetting CosmosDBDatabase, environment COSMOSDB_DATABASE.
    ''' </summary>
    Public Shared ReadOnly Property ServiceDatabaseName As String
        Get
            Return Setting("CosmosDBDatabase", "COSMOSDB_DATABASE", StandInDatabase)
        End Get
    End Property

    ''' <summary>
    ''' appSetting StorageConnectionString, environment STORAGE_CONNECTION_STRING.
    ''' </summary>
    Public Shared ReadOnly Property StorageConnectionString As String
        Get
            Return Setting("StorageConnectionString", "STORAGE_CONNECTION_STRING", StandInStorage)
        End Get
    End Property

    ''' <summary>
    ''' The master key of the account: appSetting CosmosDBKey, environment COSMOSDB_KEY (callers
    ''' name no account).
    ''' </summary>
    Public Shared Function GetMasterKey(Optional account As String = "") As String
        Return Setting("CosmosDBKey", "COSMOSDB_KEY", StandInKey)
    End Function

End Class
