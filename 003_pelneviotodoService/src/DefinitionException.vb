' Exception for definition errors that can carry the raw XML source. Only the three-argument
' constructor sets RAWXMLSource; the other constructors leave it Nothing.
Imports pelnevio.Common.Utilities

Public Class DefinitionException
    Inherits FrameworkException

    Public ReadOnly Property RAWXMLSource As String

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(message As String, innerException As Exception, xmlSource As String)
        MyBase.New(message, innerException)

        _RAWXMLSource = xmlSource
    End Sub
End Class
