''' <summary>
''' Targets auth/dbtoken; its member-less Response, built parameterless, seals itself with a fresh
''' time token.
''' </summary>
Public Class DBTokenRequest
    Inherits WebServiceRequestBase(Of DBTokenRequest.Response)

    Public Overrides ReadOnly Property ApiTargetPath As String = "auth/dbtoken"

    Public Class Response
        Inherits WebServiceResponseBase

        Public Sub New()
            MyBase.New
        End Sub

    End Class

End Class
