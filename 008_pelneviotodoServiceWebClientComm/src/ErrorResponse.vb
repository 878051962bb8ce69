''' <summary>
''' Wraps an exception as a response: ExceptionInfo copies the message and recurses through
''' InnerException, giving nested records down to the innermost exception. Both constructors use the
''' parameterless base constructor, which seals the response with a current time token.
''' </summary>
Public Class ErrorResponse
    Inherits WebServiceResponseBase

    Public ServerException As ExceptionInfo

    Public Class ExceptionInfo

        Public Sub New()
        End Sub

        Public Sub New(exception As Exception)
            Message = exception.Message
            If exception.InnerException IsNot Nothing Then
                InnerExceptionInfo = New ExceptionInfo(exception.InnerException)
            End If
        End Sub

        ''' <summary>
        ''' Human-Readable Description of the Problem.
        ''' </summary>
        Public Property Message As String
        Public Property [InnerExceptionInfo] As [ExceptionInfo]

    End Class

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(exception As Exception)
        MyBase.New
        ServerException = New ExceptionInfo(exception)
    End Sub

End Class
