' Pairs a Scriban log message with its template text and gives a window of that text around the
' message's span, for showing the message in context.
Imports Scriban.Parsing

Namespace ViewModel
Public Class ScribanLogMessage

    Private _SourceText As String

    Public Sub New(ByVal sourceText As String, ByVal logMessage As LogMessage)
        Me._SourceText = sourceText
        Me.LogMessage = logMessage

    End Sub

    Property LogMessage As LogMessage

    Public ReadOnly Property SourceText As String
        Get
            ' Starts up to 1000 characters before the span, clamped at 0; for example, start 1500,
            ' end 1600 and length 2000 give Substring(500, 1500).
            Dim lineStart = Math.Max(0, LogMessage.Span.Start.Offset - 1000)
            Dim lineEnd = LogMessage.Span.End.Offset

            ' When the span runs to Eof, the window ends 1000 characters after its start, clamped
            ' to the text length.
            If LogMessage.Span.[End] = TextPosition.Eof Then
                lineEnd = Math.Min(Me._SourceText.Length, lineStart + 1000)
            Else
                lineEnd = Math.Min(Me._SourceText.Length, lineEnd + 1000)
            End If

            Return Me._SourceText.Substring(lineStart, lineEnd - lineStart)
        End Get
    End Property
End Class
End Namespace
