Imports Polly.Retry
Imports Polly
Imports pelnevio.Common.Utilities

Public MustInherit Class RequestHandlerBase

    ''' <summary>
    ''' Shared and writable, so changing it alters the delays of every handler in the process.
    ''' </summary>
    Public Shared ExponentialWaitBaseMilliseconds As Integer = 400

    ''' <summary>
    ''' Polly numbers retries from 1, so with base 400 the delays are 800, 1600, 3200 and 6400 ms
    ''' for four retries.
    ''' </summary>
    Friend Shared Function ExponentialBackoff(arg As Integer) As TimeSpan
        Return TimeSpan.FromMilliseconds(ExponentialWaitBaseMilliseconds * Math.Pow(2, arg))
    End Function

End Class

Public MustInherit Class RequestHandlerBase(Of T As Exception) : Inherits RequestHandlerBase

    ''' <summary>
    ''' Sets the default message for <see cref="T"/>
    ''' </summary>
    Protected Message As String

    Protected Function MyPolicyAsync(retries As Integer) As AsyncRetryPolicy
        ' Only TEx is retried; any other exception ends the attempts at once.
        Return Policy.Handle(Of T).WaitAndRetryAsync(retries, AddressOf ExponentialBackoff)
    End Function

End Class

Public Class RequestHandlerBase(Of T, TEx As Exception) : Inherits RequestHandlerBase(Of TEx)

    ''' <summary>
    ''' Creates a new <see cref="RequestHandlerBase(Of TEx)"/> that can be used to wrap TryThisAsync(Of T)() calls
    ''' </summary>
    ''' <param name="msg">
    ''' The default message for <see cref="RequestHandlerException"/>.
    ''' </param>
    Public Sub New(msg As String)
        Message = msg
    End Sub


    ''' <summary>
    ''' Attempts to execute <see cref="func"/> for <paramref name="maxRetries"/> number of attempts. 
    ''' Catches <see cref="TEx"/> and encapsulates it in a <see cref="RequestHandlerException"/> containing Me.Message
    ''' </summary>
    ''' <param name="func">The function to return the <see cref="Task(Of T)"/></param>
    ''' <param name="maxRetries">The max number of retries. The default value is 4</param>
    Public Async Function TryThisAsync(func As Func(Of Task(Of T)), Optional maxRetries As Integer = 4) As Task(Of T)
        Try
            ' maxRetries counts retries, so 4 means up to five calls in total and 0 means a single
            ' call.
            Dim retval = Await MyPolicyAsync(maxRetries).ExecuteAsync(func)
            Return retval
        Catch ex As Exception
            Throw New RequestHandlerException(Message, ex)
        End Try
    End Function

End Class

Public Class RequestHandlerException : Inherits FrameworkException
    ''' <summary>
    ''' Initializes a new instance of the <see cref="RequestHandlerException"/> class with a specified error message and a reference to the inner exception that is the cause of this exception.
    ''' </summary>
    ''' <param name="message">The error message that explains the reason for the exception.</param>
    ''' <param name="innerException">The exception that is the cause of the current exception, or a null reference (Nothing in Visual Basic) if no inner exception is specified.</param>
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
