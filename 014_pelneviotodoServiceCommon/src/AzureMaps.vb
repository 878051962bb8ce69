' Calls the Azure Maps REST service through RestSharp. Each call builds a new client for the base
' address and adds the API version and the primary subscription key to the request. It then
' executes the request and turns transport errors, deserialization errors and non-2xx statuses
' into ApplicationException. FuzzySearch runs a fuzzy search along this path and returns the
' response as JSON text.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports RestSharp

Public Module AzureMaps
    Dim _PrimaryKey As String = "YOUR_AZURE_MAPS_PRIMARY_KEY"
    Dim _SecondaryKey As String = "YOUR_AZURE_MAPS_SECONDARY_KEY"
    Dim _BaseUri As String = "https://atlas.microsoft.com"

    Private Function GetClient() As RestClient
        Dim lClient As RestClient
        lClient = New RestClient()
        lClient.BaseUrl = New Uri(_BaseUri)
        Return lClient
    End Function


    Private Sub PrepareRequest(request As RestRequest)
        request.AddQueryParameter("api-version", "1.0")
        ' These parameters are added to the caller's request object, so passing the same request
        ' to Execute twice adds them a second time.
        request.AddQueryParameter("subscription-key", _PrimaryKey)

    End Sub


    Public Function Execute(Of T As New)(request As RestRequest) As T
        Dim lClient As RestClient = GetClient()
        PrepareRequest(request)

        Dim response As IRestResponse(Of T) = lClient.Execute(Of T)(request)

        ' Transport or deserialization errors throw, and so does an HTTP error status.
        If Not IsNothing(response.ErrorException) Then
            Throw New ApplicationException("Error while retrieving API response", response.ErrorException)
        End If
        ' Only statuses from 200 to 299 pass: a 404 throws "API returned status 404: " plus the
        ' description, while a 204 returns whatever Data holds.
        If CInt(response.StatusCode) < 200 OrElse CInt(response.StatusCode) >= 300 Then
            Throw New ApplicationException("API returned status " & CInt(response.StatusCode).ToString() & ": " & response.StatusDescription)
        End If

        Return response.Data
    End Function


    Public Function FuzzySearch(searchFor As String) As String
        Dim request As New RestRequest

        request.Resource = "search/fuzzy/json"
        request.AddQueryParameter("query", searchFor)


        ' Deserializing into JObject keeps the whole response tree, and ToString turns it back
        ' into indented JSON text.
        Dim result = Execute(Of JObject)(request)

        Return result.ToString()

    End Function

End Module
