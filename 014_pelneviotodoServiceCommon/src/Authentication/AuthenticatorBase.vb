' Defines the result that authenticators return and the empty base type that their input must
' derive from.
Namespace Authentication

    Public Class AuthenticationResponse
        Public IsAuthenticated As Boolean = False
        Public AuthenticationInfo As Object
        Public CaughtException As Exception
    End Class

    Public MustInherit Class AuthenticationInfo
    End Class

End Namespace
