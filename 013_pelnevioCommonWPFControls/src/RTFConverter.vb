Imports System.Text

''' <summary>
''' Wraps plain text as a minimal RTF document: the RTF control characters \ { } are escaped,
''' line breaks become \par and characters outside ASCII are written as \uN? escapes.
''' </summary>
Friend NotInheritable Class RTFConverter

    Private Const HEADER As String = "{\rtf1\ansi\deff0{\fonttbl{\f0 Segoe UI;}}\f0 "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' An RTF document without text.
    ''' </summary>
    Public Shared ReadOnly Property Empty As String
        Get
            Return HEADER & "}"
        End Get
    End Property

    Public Shared Function PlainTextToRtf(text As String) As String
        Dim sb As New StringBuilder(HEADER)
        Dim s = If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        For Each c As Char In s
            Select Case c
                Case "\"c, "{"c, "}"c
                    sb.Append("\"c).Append(c)
                Case ChrW(10)
                    sb.Append("\par ")
                Case ChrW(9)
                    sb.Append("\tab ")
                Case Else
                    If AscW(c) > 127 Then
                        ' \u takes a signed 16-bit number; ? is the fallback for readers without Unicode.
                        sb.Append("\u").Append(CShort(If(AscW(c) > 32767, AscW(c) - 65536, AscW(c)))).Append("?"c)
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        sb.Append("}"c)
        Return sb.ToString()
    End Function
End Class
