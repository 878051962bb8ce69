''' <summary>
''' Exception for model errors, raised for instance when DataModelProvider.Definition is read
''' without a provider.
''' </summary>
Public Class ModelException
    Inherits pelnevio.Common.Utilities.FrameworkException

    Public Sub New(ExceptionMessage As String, innerException As Exception)
        MyBase.New(ExceptionMessage, innerException)
    End Sub

    Public Sub New(ExceptionMessage As String)
        MyBase.New(ExceptionMessage)
    End Sub
End Class
