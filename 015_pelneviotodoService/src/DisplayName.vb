' Turns a display pattern with bracketed field paths into a readable name. The constructor parses
' the pattern once, listing each distinct path in order and swapping it for a numbered
' placeholder. GetDisplayNameAsyncFrom then asks an IDisplayNameProvider for each path's text,
' fills the placeholders and tidies the result with CleanupDisplayNameString. The ordered path
' list and the format pattern are the state these steps share.
Imports System.Text.RegularExpressions
Imports pelnevio.Common.Logging

Public Class DisplayName
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Private _RawPattern As String = ""
    Private _FormatPattern As String = ""

    Public Sub New(displayPattern As String)
        _RawPattern = displayPattern
        TryParseDisplayName()
    End Sub

    ''' <summary>
    ''' Created on first use; each path's position in this list is its placeholder number in
    ''' _FormatPattern.
    ''' </summary>
    Private ReadOnly Property IndexedPaths As List(Of String)
        Get
            If _IndexedPaths Is Nothing Then
                _IndexedPaths = New List(Of String)
            End If
            Return _IndexedPaths
        End Get
    End Property

    Private _IndexedPaths As List(Of String)

    Private _Cached As Boolean = False

    Public Sub ClearCache()
        _Cached = False
    End Sub

    Private _CachedValue As String

    Private Sub TryParseDisplayName()
        Try
            _FormatPattern = _RawPattern.Trim
            If _FormatPattern <> "" Then
                ' Example: "[Name] - [City] ([Name])" gives paths Name, City and format "{0} - {1}
                ' ({0})"; Replace swaps every occurrence at the first match, so a repeated path
                ' needs no second pass.
                For Each match As Match In Regex.Matches(_RawPattern, "\[[\w#\._ ]+\]")

                    Dim cleanPath As String = match.Value.Substring(1, match.Value.Length - 2) 'remove brackets

                    If Not IndexedPaths.Contains(cleanPath) Then
                        IndexedPaths.Add(cleanPath)
                        _FormatPattern = _FormatPattern.Replace(match.Value, "{" & IndexedPaths.IndexOf(cleanPath) & "}")
                    End If
                Next
            End If

        Catch ex As Exception
            ' A parse failure is only logged, and the paths and pattern built up to that point
            ' stay in use.
            log.Warn(ex, "Error while Parsing DisplayName")
        End Try

    End Sub

    ''' <summary>
    ''' ByRef, so the caller's variable also receives the cleaned text, before the final Trim.
    ''' Example: "Smith - ( ) , " loses "( )", then the loop strips " , " and next " -" from the
    ''' end, giving "Smith".
    ''' </summary>
    Public Shared Function CleanupDisplayNameString(ByRef displayNameString As String) As String

        'cleanup empty brackets, double whitespace etc.
        displayNameString = Regex.Replace(displayNameString, "\s+", " ")
        displayNameString = Regex.Replace(displayNameString, "-\s*-", "-")
        displayNameString = Regex.Replace(displayNameString, ",\s*,", ",")
        displayNameString = Regex.Replace(displayNameString, ";\s*;", ";")
        displayNameString = Regex.Replace(displayNameString, ":\s*;", ":")
        displayNameString = Regex.Replace(displayNameString, "\(\s*\(", "(")
        displayNameString = Regex.Replace(displayNameString, "\)\s*\)", ")")
        displayNameString = Regex.Replace(displayNameString, "\(\s*\)", "")
        displayNameString = Regex.Replace(displayNameString, "'\s*'", "")
        displayNameString = Regex.Replace(displayNameString, "\s+", " ")

        Dim r = displayNameString

        ' Repeats until neither end changes, since removing one stray separator can expose
        ' another.
        Do
            displayNameString = r
            r = Regex.Replace(r, "^\s*[-,;:\)]\s*", "")
            r = Regex.Replace(r, "\s*[-,;:\(]\s*$", "")
        Loop While r <> displayNameString

        Return displayNameString.Trim()
    End Function

    Public Async Function GetDisplayNameAsyncFrom(provider As IDisplayNameProvider, Optional live As Boolean = False) As Task(Of String)

        If Not live AndAlso _Cached Then Return _CachedValue

        Dim fieldValues As New List(Of String)
        For Each s As String In IndexedPaths
            Dim r = ""
            Try
                ' The reserved path _ID is answered by DisplayNameID instead of a text lookup.
                If s = "_ID" Then
                    r = provider.DisplayNameID
                Else

                    r = Await provider.GetDisplayText(s)

                End If
            Catch e As Exception
                ' A failing lookup puts the exception's type name into the text instead of
                ' aborting the whole name.
                r = e.GetType.ToString
            End Try

            fieldValues.Add(r)
        Next

        ' The argument order follows IndexedPaths, so each {n} receives the text for path n.
        Dim name = String.Format(_FormatPattern, fieldValues.ToArray)

        Dim result = CleanupDisplayNameString(name)
        If Not live Then _CachedValue = result

        Return result
    End Function
End Class
