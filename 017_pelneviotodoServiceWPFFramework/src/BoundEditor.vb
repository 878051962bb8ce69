' Subclasses TextEditor, but the editor the user sees is the "_EditorControl" part of the control
' template. BoundText keeps a copy of that editor's text. A change to BoundText is pushed into the
' inner editor at once, or deferred until OnApplyTemplate if the editor does not exist yet. Edits
' made in the inner editor reach BoundText only through a polling loop and through the Unloaded
' handler. _UpdateLock stops those copies from echoing back into the editor, and _LoopVersion
' retires stale loops.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ICSharpCode.AvalonEdit
Imports ICSharpCode.AvalonEdit.Search
Imports GalaSoft.MvvmLight.CommandWpf
Imports CSharpControls

Public Class BoundEditor
    Inherits TextEditor

    Private _Editor As TextEditor
    ''' <summary>
    ''' The lambda reads _Editor when the command runs, so it uses whichever editor the latest
    ''' template supplied.
    ''' </summary>
    Private _FindAndReplaceCommand As ICommand = New RelayCommand(Sub() AEFindReplaceDialog.ShowForReplace(_Editor))
    Private _UpdateLock As Boolean = False
    ''' <summary>
    ''' Raised to end the running loop; each loop runs only while this matches the value it started with.
    ''' </summary>
    Private _LoopVersion As Integer = 0


    Public Sub New()
        MyBase.New()
        ' Restarts polling after an Unloaded event ended it, but only once a template has supplied
        ' the editor.
        AddHandler Loaded, Sub(s, e)
                               If _Editor IsNot Nothing Then
                                   _LoopVersion += 1
                                   UpdateTextLoop()
                               End If
                           End Sub
        AddHandler Unloaded, Sub(s, e)
                                 ' Bumping the version makes the running loop exit at its next
                                 ' check. The final text is then copied here, so no edit is lost
                                 ' on unload.
                                 _LoopVersion += 1
                                 If _Editor IsNot Nothing AndAlso BoundText <> _Editor.Text Then
                                     _UpdateLock = True
                                     BoundText = _Editor.Text
                                     _UpdateLock = False
                                 End If
                             End Sub
    End Sub


    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(BoundEditor), New FrameworkPropertyMetadata(GetType(BoundEditor)))

    End Sub


    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        _Editor = CType(Me.GetTemplateChild("_EditorControl"), TextEditor)

        SearchPanel.Install(_Editor)

        ' A BoundText value set before the template existed was only flagged. Applying it now
        ' keeps the new editor from starting empty.
        If _PendingEditorUpdate Then
            _PendingEditorUpdate = False
            SetEditorTextFromBoundProperty()
        End If

        ' A new template means a new editor. The loop tied to the old one sees the changed version
        ' and stops, and a fresh loop takes over.
        _LoopVersion += 1
        UpdateTextLoop()

    End Sub


    Public ReadOnly Property FindAndReplaceCommand As ICommand
        Get
            Return _FindAndReplaceCommand
        End Get
    End Property


    Public Shared ReadOnly BoundTextProperty As DependencyProperty =
          DependencyProperty.Register("BoundText", GetType(String), GetType(BoundEditor), New PropertyMetadata("", AddressOf BoundTextChanged))

    Public Property BoundText() As String
        Get
            Return CStr(GetValue(BoundTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BoundTextProperty, value)
        End Set
    End Property


    Private Shared Sub BoundTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Try
            ' Any exception, including a failed cast, is swallowed, so a binding update cannot
            ' fail through this callback.
            CType(d, BoundEditor).SetEditorTextFromBoundProperty()
        Catch ex As Exception

            'Ignore

        End Try

    End Sub

    Dim _PendingEditorUpdate As Boolean
    Private Sub SetEditorTextFromBoundProperty()
        ' The lock is set while the editor's own text is being copied into BoundText. Without it,
        ' this callback would write that same text straight back into the editor.
        If _UpdateLock Then Exit Sub

        If _Editor IsNot Nothing AndAlso _Editor.Text <> BoundText Then

            _Editor.Text = BoundText

        Else
            ' This branch runs both when no editor exists yet and when the texts already match. In
            ' the second case the flag only causes one redundant comparison at the next
            ' OnApplyTemplate.
            _PendingEditorUpdate = True
        End If

    End Sub

    ''' <summary>
    ''' Polls every 1.5 s, so an edit reaches BoundText up to 1.5 s late. The loop ends when the control is unloaded or the template is applied again.
    ''' </summary>
    Private Async Sub UpdateTextLoop()

        ' Example: a loop starts with version 3. Unloaded raises the version to 4, so after its
        ' current delay the loop sees 3 <> 4 and ends.
        Dim loopVersion As Integer = _LoopVersion
        Do While loopVersion = _LoopVersion

            If _Editor IsNot Nothing Then

                If BoundText <> _Editor.Text Then
                    _UpdateLock = True
                    BoundText = _Editor.Text
                    _UpdateLock = False

                End If

            End If

            'TO IMPROVE PERFORMANCE
            Await Task.Delay(1500)

        Loop


    End Sub

End Class
