''' <summary>
''' Parses a command path of the form name:parameter, splitting at the first colon, and writes it
''' back the same way, leaving out the colon when the parameter is empty. For example, "Open:a:b"
''' gives FunctionName "Open" and Parameter "a:b". A path without a colon becomes the whole name.
''' IsScript is true whenever the name is non-empty.
''' </summary>
Public Class UserCommandPath
    Public ReadOnly Property IsScript As Boolean
        Get
            Return (FunctionName <> "")
        End Get
    End Property
    Public FunctionName As String = ""
    Public Parameter As String = ""

    Public Sub New(functionName As String)
        Me.FunctionName = functionName
    End Sub
    Public Sub New(functionName As String, parameter As String)
        Me.Parameter = parameter

        Me.FunctionName = functionName
    End Sub

    Public Shared Function FromPath(inputPath As String) As UserCommandPath
        Dim idx As Integer
        idx = InStr(inputPath, ":")

        If idx = 0 Then Return New UserCommandPath(inputPath)

        Return New UserCommandPath(Left(inputPath, idx - 1), Mid(inputPath, idx + 1))
    End Function

    Public Overrides Function ToString() As String
        If Parameter <> "" Then
            Return String.Format("{0}:{1}", FunctionName, Parameter)
        Else
            Return FunctionName
        End If
    End Function
End Class
