Imports ICSharpCode.AvalonEdit

Namespace Global.CSharpControls

    ''' <summary>
    ''' Find and replace for an AvalonEdit TextEditor (BoundEditor's find/replace command): a small
    ''' window with the text to find, its replacement and "match case"; Replace replaces the next
    ''' occurrence after the last one replaced, Replace all every occurrence.
    ''' </summary>
    Public Class AEFindReplaceDialog
        Inherits Window

        Private ReadOnly _Editor As TextEditor
        Private ReadOnly _FindText As New TextBox With {.Margin = New Thickness(4)}
        Private ReadOnly _ReplaceText As New TextBox With {.Margin = New Thickness(4)}
        Private ReadOnly _MatchCase As New CheckBox With {.Content = "Groß-/Kleinschreibung beachten", .Margin = New Thickness(4)}
        Private ReadOnly _Status As New TextBlock With {.Margin = New Thickness(4)}
        ''' <summary>
        ''' Offset in the editor text where ReplaceNext starts its next search; it points just past
        ''' the last inserted replacement so that the replacement is not matched again, and
        ''' ReplaceAll resets it to 0.
        ''' </summary>
        Private _Position As Integer = 0

        ''' <summary>
        ''' The constructor is private, so instances come only from ShowForReplace, which supplies
        ''' the editor and sets the owner.
        ''' </summary>
        Private Sub New(editor As TextEditor)
            _Editor = editor
            Title = "Suchen und Ersetzen"
            SizeToContent = SizeToContent.WidthAndHeight
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterOwner

            ' IsDefault lets Enter trigger Replace, and IsCancel on the close button lets Escape
            ' close the window.
            Dim replaceButton As New Button With {.Content = "Ersetzen", .Margin = New Thickness(4), .IsDefault = True}
            Dim replaceAllButton As New Button With {.Content = "Alle ersetzen", .Margin = New Thickness(4)}
            Dim closeButton As New Button With {.Content = "Schließen", .Margin = New Thickness(4), .IsCancel = True}
            AddHandler replaceButton.Click, Sub() ReplaceNext()
            AddHandler replaceAllButton.Click, Sub() ReplaceAll()
            AddHandler closeButton.Click, Sub() Close()

            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(replaceButton)
            buttons.Children.Add(replaceAllButton)
            buttons.Children.Add(closeButton)

            Dim panel As New StackPanel With {.Margin = New Thickness(8), .MinWidth = 320}
            panel.Children.Add(New TextBlock With {.Text = "Suchen nach:", .Margin = New Thickness(4, 4, 4, 0)})
            panel.Children.Add(_FindText)
            panel.Children.Add(New TextBlock With {.Text = "Ersetzen durch:", .Margin = New Thickness(4, 4, 4, 0)})
            panel.Children.Add(_ReplaceText)
            panel.Children.Add(_MatchCase)
            panel.Children.Add(_Status)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>
        ''' Shows the dialog for the editor; nothing happens without an editor.
        ''' </summary>
        Public Shared Sub ShowForReplace(editor As TextEditor)
            If editor Is Nothing Then Return
            Dim dialog As New AEFindReplaceDialog(editor)
            ' The owner is the window holding the editor, so CenterOwner centers the dialog over
            ' it; Show is modeless, so the editor stays usable while the dialog is open.
            dialog.Owner = Window.GetWindow(editor)
            dialog.Show()
            dialog._FindText.Focus()
        End Sub

        Private ReadOnly Property Comparison As StringComparison
            Get
                ' IsChecked is a nullable Boolean; comparing it with True treats the indeterminate
                ' state (Nothing) like unchecked, which means a case-insensitive search.
                Return If(_MatchCase.IsChecked = True, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Private Sub ReplaceNext()
            Dim find = _FindText.Text
            If String.IsNullOrEmpty(find) Then Return
            Dim text = If(_Editor.Text, "")
            ' The text may have become shorter since the last replacement, and IndexOf throws when
            ' the start index is past the end, so the search falls back to the top.
            If _Position > text.Length Then _Position = 0
            ' Example: text "a-a-a", find "a", replace "bb": the first call hits index 0, the text
            ' becomes "bb-a-a" and _Position becomes 2; the next call finds the "a" at 3.
            Dim index = text.IndexOf(find, _Position, Comparison)
            ' Past the last occurrence the search starts again at the top.
            If index < 0 AndAlso _Position > 0 Then index = text.IndexOf(find, 0, Comparison)
            If index < 0 Then
                _Status.Text = "Nicht gefunden."
                Return
            End If
            ' The whole document text is rebuilt and assigned, with the match cut out and the
            ' replacement spliced in.
            _Editor.Text = text.Substring(0, index) & _ReplaceText.Text & text.Substring(index + find.Length)
            _Position = index + _ReplaceText.Text.Length
            _Status.Text = ""
        End Sub

        Private Sub ReplaceAll()
            Dim find = _FindText.Text
            If String.IsNullOrEmpty(find) Then Return
            Dim text = If(_Editor.Text, "")
            Dim result As New System.Text.StringBuilder
            Dim count = 0
            Dim start = 0
            Dim index = text.IndexOf(find, 0, Comparison)
            While index >= 0
                ' Copies the unchanged stretch between the end of the previous match and this
                ' match, then the replacement.
                result.Append(text, start, index - start).Append(_ReplaceText.Text)
                ' The search resumes after the whole match, so occurrences don't overlap: "aaa"
                ' with find "aa" gives one replacement and "a" remains.
                start = index + find.Length
                count += 1
                index = text.IndexOf(find, start, Comparison)
            End While
            ' Appends the tail after the last match; with no match the whole text is copied
            ' unchanged and the count stays 0.
            result.Append(text, start, text.Length - start)
            _Editor.Text = result.ToString()
            _Position = 0
            _Status.Text = $"{count} ersetzt."
        End Sub

    End Class

End Namespace
