' Slides a timeline's visible window and forwards an expand-all toggle. Repeat buttons go through
' RepeatButton_Click to ShiftBy, which moves the range slider's bounds and selection together.
' ExpandAllCommand passes the state of ToggleExpandAll to TLPTest.ToggleExpandAll. ItemsSource and
' ItemTemplateSelector have no change callback, so setting them runs no code in this class.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight.CommandWpf
Imports Xceed.Wpf.Toolkit

Public Class ScrollableTimeLinePanel
    Inherits UserControl
    Const SecPerDay As Long = 86400
    Private _ExpandAllCommand As RelayCommand
    Private _bToggle As Boolean = False

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    ''' <summary>
    ''' Each repeat button names its direction in its Tag as a string. A step is 24 slider units, or
    ''' 24 * 7 = 168 for the fast buttons. A Tag outside the four cases does nothing, but a button
    ''' with no Tag throws NullReferenceException on ToString.
    ''' </summary>
    Private Sub RepeatButton_Click(sender As Object, e As RoutedEventArgs)
        Dim btn = CType(sender, Control)
        Select Case btn.Tag.ToString
            Case "Left"
                ShiftBy(-24)
            Case "LeftFast"
                ShiftBy(-24 * 7)
            Case "Right"
                ShiftBy(24)
            Case "RightFast"
                ShiftBy(24 * 7)
        End Select
    End Sub
    ''' <summary>
    ''' Moves Minimum, LowerValue, HigherValue and Maximum by the same amount, so the range width
    ''' and selection width stay the same. The order keeps Minimum &lt;= LowerValue &lt;=
    ''' HigherValue &lt;= Maximum true after every single assignment: a right shift raises Maximum
    ''' first, and a left shift lowers Minimum first. For example, 0, 48, 96, 240 shifted by 24
    ''' becomes 24, 72, 120, 264.
    ''' </summary>
    Private Sub ShiftBy(val As Double)
        With _DateSlider
            If val > 0 Then
                .Maximum += val
                .HigherValue += val
                .LowerValue += val
                .Minimum += val
            Else
                .Minimum += val
                .LowerValue += val
                .HigherValue += val
                .Maximum += val
            End If
        End With
    End Sub
    ''' <summary>
    ''' Identifies the <see cref="ItemTemplateSelector"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly ItemTemplateSelectorProperty As DependencyProperty = DependencyProperty.Register("ItemTemplateSelector", GetType(System.Windows.Controls.DataTemplateSelector), GetType(ScrollableTimeLinePanel), New PropertyMetadata(Nothing))
    ''' <summary>
    '''  Gets or Sets the ItemTemplateSelector for this ScrollableTimeLinePanel.
    ''' </summary>
    Public Property ItemTemplateSelector As System.Windows.Controls.DataTemplateSelector
        Get
            Return CType(GetValue(ItemTemplateSelectorProperty), DataTemplateSelector)
        End Get

        Set(ByVal value As DataTemplateSelector)
            SetValue(ItemTemplateSelectorProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Identifies the <see cref="ItemsSource"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(ScrollableTimeLinePanel), New PropertyMetadata(Nothing))

    ''' <summary>
    '''  Gets or Sets the ItemsSource for this ScrollableTimeLinePanel.
    ''' </summary>
    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get

        Set(ByVal value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public ReadOnly Property ExpandAllCommand() As RelayCommand
        Get
            If _ExpandAllCommand Is Nothing Then
                _ExpandAllCommand = New RelayCommand(AddressOf ExpandAllExecute, AddressOf ExpandAllCanExecute, False)
            End If

            Return _ExpandAllCommand
        End Get
    End Property

    Private Sub ExpandAllExecute()
        ' IsChecked is a nullable Boolean, so reading .Value throws InvalidOperationException if
        ' the toggle is in the indeterminate (Nothing) state.
        TLPTest.ToggleExpandAll(ToggleExpandAll.IsChecked.Value)
    End Sub

    Private Function ExpandAllCanExecute() As Boolean
        Return True
    End Function
End Class
