' Keeps BoundText and the text of the editor named "_EditorControl" in the template in step. A
' change to BoundText is written into that editor straight away, or held as pending until
' OnApplyTemplate finds the editor. Editor text flows back into BoundText through a polling loop
' that runs while the control is loaded.
Imports System.Windows
Imports ICSharpCode.AvalonEdit

Public Class BindingEditor
    Inherits TextEditor

    Private _Editor As TextEditor
    ''' <summary>
    ''' Set only while the loop writes BoundText, so the change callback does not write the same
    ''' text back into the editor.
    ''' </summary>
    Private _UpdateLock As Boolean = False


    Public Shared ReadOnly BoundTextProperty As DependencyProperty = DependencyProperty.Register(
            "BoundText",
            GetType(String),
            GetType(BindingEditor),
            New PropertyMetadata("", AddressOf BoundTextChanged)
        )


    Private _PendingEditorUpdate As Boolean
    ''' <summary>
    ''' Each start of UpdateTextLoop, and each Unloaded event, increments this value, so any older
    ''' loop sees a mismatch after its next delay and exits.
    ''' </summary>
    Private _LoopId As Integer
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(BindingEditor),
                                                 New FrameworkPropertyMetadata(GetType(BindingEditor)))
    End Sub

    Public Sub New()
        AddHandler Loaded, Sub(s, e) UpdateTextLoop()
        AddHandler Unloaded, Sub(s, e) _LoopId += 1
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        _Editor = GetTemplateChild("_EditorControl")
        If _PendingEditorUpdate Then
            _PendingEditorUpdate = False
            SetEditorTextFromBoundProperty()
        End If

        ' Loaded also starts a loop; whichever start comes last wins, because it bumps _LoopId.
        UpdateTextLoop()
    End Sub

    Public Property BoundText As String
        Get
            Return Me.GetValue(BoundTextProperty)
        End Get
        Set(value As String)
            Me.SetValue(BoundTextProperty, value)
        End Set
    End Property


    Private Shared Sub BoundTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Exceptions from the editor update are swallowed, so a failed push leaves the editor text
        ' unchanged.
        Try
            DirectCast(d, BindingEditor).SetEditorTextFromBoundProperty()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' When the editor is missing, or already holds the same text, the pending flag is set instead,
    ''' and OnApplyTemplate writes BoundText later.
    ''' </summary>
    Private Sub SetEditorTextFromBoundProperty()
        If Not _UpdateLock Then
            If _Editor IsNot Nothing AndAlso _Editor.Text <> BoundText Then
                _Editor.Text = BoundText
            Else
                _PendingEditorUpdate = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies editor text into BoundText every 1.5 s while the control is loaded, so bindings
    ''' see typing up to 1.5 s late.
    ''' </summary>
    Private Async Sub UpdateTextLoop()
        _LoopId += 1
        Dim id As Integer = _LoopId
        ' The loop ends one delay after the id changes, so up to one extra copy can still happen
        ' after unloading.
        Do While id = _LoopId
            If _Editor IsNot Nothing Then
                _UpdateLock = True
                BoundText = _Editor.Text
                _UpdateLock = False
            End If

            Await Task.Delay(1500)
        Loop
    End Sub
End Class
