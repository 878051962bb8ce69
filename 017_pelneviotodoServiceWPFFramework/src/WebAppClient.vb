' Requests a client token through the CosmosDBResources security helper and always returns a
' single string. That string is the token response JSON on success, the error text for an error
' response, or the exception message if the call throws.
Imports DBAccessCosmosDB
Imports Effortless.Net.Encryption
Imports IdentityModel.Client
Imports System.Net.Http
Imports pelnevio.Common.Logging

Public Class WebAppClient

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Async Function connect() As Threading.Tasks.Task(Of String)

        Try
            Dim tokenResponse = Await CosmosDBResources.Security.GetClientToken()

            If tokenResponse.IsError Then Return tokenResponse.Error

            Return tokenResponse.Json.ToString()

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

End Class
