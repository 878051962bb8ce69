''' <summary>
''' Requests advancement to the next authorization state
''' </summary>
''' <remarks>This "finalizes" both the access point and collection context.  Before issuing this request, check the LoginResponse.AccessInfo to find a specific access point.</remarks>
Public Class AccessPointSelectionRequest
    Inherits WebServiceRequestBase(Of AccessPointSelectionRequest.Response)

    ''' <summary>
    ''' Sends only the base seed and token; this request has no fields of its own.
    ''' </summary>
    Public Overrides ReadOnly Property ApiTargetPath As String = "login/selectap"

    ''' <summary>
    ''' Empty response: only the base timing and token fields come back.
    ''' </summary>
    Public Class Response
        Inherits WebServiceResponseBase


    End Class

End Class
