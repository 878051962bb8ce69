' Modal prompt window showing a question with an editable default answer; GetResult opens it and
' returns the typed text.
Imports System.Windows
Imports pelnevio.Common.WPFControls

Public Class TextInputBox

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Public Sub New(prompt As String, defaultText As String)
        InitializeComponent()
        _Prompt.Text = prompt
        _InputBox.Text = defaultText
    End Sub

    ''' <summary>
    ''' Once the window is visible, the text is selected and focused, so typing replaces the
    ''' default.
    ''' </summary>
    Private Sub SelectSetupName_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        _InputBox.SelectAll()
        _InputBox.Focus()

    End Sub

    Public ReadOnly Property Answer As String
        Get
            Return _InputBox.Text
        End Get
    End Property

    Public Shared Function GetResult(question As String, Optional defaultAnswer As String = "") As String
        Dim box = New TextInputBox(question, defaultAnswer)
        ' Cancel or closing the window yields "", the same as an empty answer.
        If box.ShowDialog = True Then
            Return box.Answer
        End If
        Return ""
    End Function
End Class
