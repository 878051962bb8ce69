' Controls of the views of todoService.WPFFramework: an icon button, button-group widths, a text box
' placeholder, a caption, a busy indicator with a refresh button and a switchable read-only text box.
' Their looks are in Themes/Generic.xaml.

''' <summary>
''' A button with an optional icon (IconName from the Material Design icon font, or IconKey naming an image
''' resource) beside its content, a corner radius and an accent. cmd is the same as Command.
''' </summary>
Public Class ButtonWithIcon
    Inherits Button

    ''' <summary>
    ''' Overriding the default style key makes WPF look up the style registered for the
    ''' ButtonWithIcon type rather than Button's style, so the template that draws the icon, check
    ''' mark, corner radius and accent is applied.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ButtonWithIcon), New FrameworkPropertyMetadata(GetType(ButtonWithIcon)))
    End Sub

    Public Shared ReadOnly IconNameProperty As DependencyProperty = DependencyProperty.Register("IconName", GetType(String), GetType(ButtonWithIcon), New PropertyMetadata(""))
    Public Property IconName As String
        Get
            Return CStr(GetValue(IconNameProperty))
        End Get
        Set(value As String)
            SetValue(IconNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IconKeyProperty As DependencyProperty = DependencyProperty.Register("IconKey", GetType(String), GetType(ButtonWithIcon), New PropertyMetadata(""))
    ''' <summary>
    ''' Key of an ImageSource resource shown as the icon.
    ''' </summary>
    Public Property IconKey As String
        Get
            Return CStr(GetValue(IconKeyProperty))
        End Get
        Set(value As String)
            SetValue(IconKeyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing here links IconVisibility to IconName or IconKey, so setting a name alone leaves the
    ''' icon Collapsed; the caller must also set this to Visible.
    ''' </summary>
    Public Shared ReadOnly IconVisibilityProperty As DependencyProperty = DependencyProperty.Register("IconVisibility", GetType(Visibility), GetType(ButtonWithIcon), New PropertyMetadata(Visibility.Collapsed))
    Public Property IconVisibility As Visibility
        Get
            Return CType(GetValue(IconVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(IconVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' As with IconVisibility, the default Collapsed hides the check mark until the caller sets it.
    ''' </summary>
    Public Shared ReadOnly CheckVisibilityProperty As DependencyProperty = DependencyProperty.Register("CheckVisibility", GetType(Visibility), GetType(ButtonWithIcon), New PropertyMetadata(Visibility.Collapsed))
    ''' <summary>
    ''' Shows a check mark beside the content.
    ''' </summary>
    Public Property CheckVisibility As Visibility
        Get
            Return CType(GetValue(CheckVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(CheckVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' NaN is the "no group width" marker; OnWidthSettingChanged treats it like CustomizeWidth and
    ''' clears Width. For example, DynamicSize.Of1Row gives Width 40 and Quadruple1Row gives 160
    ''' while CustomizeWidth stays False.
    ''' </summary>
    Public Shared ReadOnly ButtonGroupItemWidthProperty As DependencyProperty = DependencyProperty.Register("ButtonGroupItemWidth", GetType(Double), GetType(ButtonWithIcon), New PropertyMetadata(Double.NaN, AddressOf OnWidthSettingChanged))
    ''' <summary>
    ''' Width of the button in a button group (DynamicSize); it sets Width unless CustomizeWidth.
    ''' </summary>
    Public Property ButtonGroupItemWidth As Double
        Get
            Return CDbl(GetValue(ButtonGroupItemWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ButtonGroupItemWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This shares its callback with ButtonGroupItemWidth, so changing either one works out Width
    ''' again from both current values.
    ''' </summary>
    Public Shared ReadOnly CustomizeWidthProperty As DependencyProperty = DependencyProperty.Register("CustomizeWidth", GetType(Boolean), GetType(ButtonWithIcon), New PropertyMetadata(False, AddressOf OnWidthSettingChanged))
    ''' <summary>
    ''' True lets the button size to its content instead of taking ButtonGroupItemWidth.
    ''' </summary>
    Public Property CustomizeWidth As Boolean
        Get
            Return CBool(GetValue(CustomizeWidthProperty))
        End Get
        Set(value As Boolean)
            SetValue(CustomizeWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF calls this only when a value changes, not for the registered defaults, so a button that
    ''' never sets either property keeps whatever Width it was given. Once either property is set,
    ''' this method owns the local Width value.
    ''' </summary>
    Private Shared Sub OnWidthSettingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim b = DirectCast(d, ButtonWithIcon)
        If b.CustomizeWidth OrElse Double.IsNaN(b.ButtonGroupItemWidth) Then
            ' ClearValue drops the local Width, including one set in markup, so the width falls
            ' back to a style value or to Auto sizing to the content.
            b.ClearValue(WidthProperty)
        Else
            ' This is a local value, so it overrides any Width from a style until the next change
            ' clears or replaces it.
            b.Width = b.ButtonGroupItemWidth
        End If
    End Sub

    ''' <summary>
    ''' The value is only stored here; no callback acts on it.
    ''' </summary>
    Public Shared ReadOnly WindowStyleProperty As DependencyProperty = DependencyProperty.Register("WindowStyle", GetType(Style), GetType(ButtonWithIcon), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Style for a window that the button's command opens.
    ''' </summary>
    Public Property WindowStyle As Style
        Get
            Return DirectCast(GetValue(WindowStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(WindowStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' NaN is WPF's Auto for element sizes, so an image sized from this property takes its natural
    ''' height until a number is set.
    ''' </summary>
    Public Shared ReadOnly PictureHeightProperty As DependencyProperty = DependencyProperty.Register("PictureHeight", GetType(Double), GetType(ButtonWithIcon), New PropertyMetadata(Double.NaN))
    Public Property PictureHeight As Double
        Get
            Return CDbl(GetValue(PictureHeightProperty))
        End Get
        Set(value As Double)
            SetValue(PictureHeightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Like PictureHeight, NaN leaves the width to the image's natural size.
    ''' </summary>
    Public Shared ReadOnly PictureWidthProperty As DependencyProperty = DependencyProperty.Register("PictureWidth", GetType(Double), GetType(ButtonWithIcon), New PropertyMetadata(Double.NaN))
    Public Property PictureWidth As Double
        Get
            Return CDbl(GetValue(PictureWidthProperty))
        End Get
        Set(value As Double)
            SetValue(PictureWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default of 0 gives square corners.
    ''' </summary>
    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(ButtonWithIcon), New PropertyMetadata(New CornerRadius(0)))
    Public Property CornerRadius As CornerRadius
        Get
            Return CType(GetValue(CornerRadiusProperty), CornerRadius)
        End Get
        Set(value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsAccentedProperty As DependencyProperty = DependencyProperty.Register("IsAccented", GetType(Boolean), GetType(ButtonWithIcon), New PropertyMetadata(False))
    ''' <summary>
    ''' Draws the button in the accent colour (e.g. unsaved changes).
    ''' </summary>
    Public Property IsAccented As Boolean
        Get
            Return CBool(GetValue(IsAccentedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsAccentedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' cmd is a separate ICommand property whose callback copies each new value into
    ''' Button.Command. The copy goes one way only: setting Command directly does not change cmd.
    ''' </summary>
    Public Shared ReadOnly cmdProperty As DependencyProperty = DependencyProperty.Register("cmd", GetType(ICommand), GetType(ButtonWithIcon), New PropertyMetadata(Nothing, AddressOf OnCmdChanged))
    Public Property cmd As ICommand
        Get
            Return DirectCast(GetValue(cmdProperty), ICommand)
        End Get
        Set(value As ICommand)
            SetValue(cmdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This fires only when cmd changes, so cmd's default Nothing never touches a Command set by
    ''' other means.
    ''' </summary>
    Private Shared Sub OnCmdChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' When cmd is set back to Nothing, DirectCast yields Nothing and clears Command as well.
        DirectCast(d, ButtonWithIcon).Command = DirectCast(e.NewValue, ICommand)
    End Sub

End Class

''' <summary>
''' Widths of buttons in a button group: Of1Row is one unit, Quadruple1Row four.
''' </summary>
Public NotInheritable Class DynamicSize
    ''' <summary>
    ''' The private constructor prevents instances; only the shared width values are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each group width is a multiple of this 40-unit step, in device-independent pixels.
    ''' </summary>
    Public Const Unit As Double = 40
    Public Shared ReadOnly Of1Row As Double = Unit
    Public Shared ReadOnly Quadruple1Row As Double = 4 * Unit
End Class

''' <summary>
''' Attached Placeholder: a text box shows it (greyed) while its text is empty.
''' </summary>
Public NotInheritable Class ControlsHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Setting the attached value on any element runs OnPlaceholderChanged, but only a TextBox gets
    ''' the placeholder behaviour; other elements just store the string.
    ''' </summary>
    Public Shared ReadOnly PlaceholderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Placeholder", GetType(String), GetType(ControlsHelper), New PropertyMetadata("", AddressOf OnPlaceholderChanged))

    Public Shared Function GetPlaceholder(element As DependencyObject) As String
        Return CStr(element.GetValue(PlaceholderProperty))
    End Function

    Public Shared Sub SetPlaceholder(element As DependencyObject, value As String)
        element.SetValue(PlaceholderProperty, value)
    End Sub

    Private Shared Sub OnPlaceholderChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim box = TryCast(d, TextBox)
        If box Is Nothing Then Return
        ' Removing the handler before adding it keeps exactly one subscription when the
        ' placeholder is changed several times. Removing a handler that was never added does
        ' nothing.
        RemoveHandler box.TextChanged, AddressOf OnTextChanged
        AddHandler box.TextChanged, AddressOf OnTextChanged
        ' The new placeholder is applied at once, so an empty box shows it without waiting for a
        ' text change.
        ShowPlaceholder(box)
    End Sub

    Private Shared Sub OnTextChanged(sender As Object, e As TextChangedEventArgs)
        ShowPlaceholder(DirectCast(sender, TextBox))
    End Sub

    ''' <summary>
    ''' The placeholder is drawn as the box's Background, not as text, so it never enters Text. A
    ''' locally set Background on such a box is replaced here and later cleared, so its normal
    ''' background must come from a style.
    ''' </summary>
    Private Shared Sub ShowPlaceholder(box As TextBox)
        Dim text = GetPlaceholder(box)
        ' For example, with placeholder "Search" and empty Text the grey word is shown. Typing "a"
        ' raises TextChanged, which comes back here and clears the brush; deleting the text brings
        ' it back.
        If String.IsNullOrEmpty(box.Text) AndAlso Not String.IsNullOrEmpty(text) Then
            ' Stretch None keeps the caption at its natural size, pinned left and centred
            ' vertically. The 2-unit margin keeps it off the left edge.
            box.Background = New Media.VisualBrush(New TextBlock With {.Text = text, .Foreground = Media.Brushes.Gray, .Margin = New Thickness(2, 0, 0, 0)}) With {
                .Stretch = Media.Stretch.None, .AlignmentX = Media.AlignmentX.Left, .AlignmentY = Media.AlignmentY.Center}
        Else
            box.ClearValue(Control.BackgroundProperty)
        End If
    End Sub
End Class

''' <summary>
''' Content with a caption in front of it.
''' </summary>
Public Class CaptionControl
    Inherits ContentControl

    ''' <summary>
    ''' As with ButtonWithIcon, this selects the CaptionControl style so the caption is drawn in
    ''' front of the content.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(CaptionControl), New FrameworkPropertyMetadata(GetType(CaptionControl)))
    End Sub

    Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(String), GetType(CaptionControl), New PropertyMetadata(""))
    Public Property Caption As String
        Get
            Return CStr(GetValue(CaptionProperty))
        End Get
        Set(value As String)
            SetValue(CaptionProperty, value)
        End Set
    End Property
End Class

''' <summary>
''' Shows a running progress bar with BusyText while IsBusy, and otherwise a refresh button
''' styled by btnRefreshStyle (its command comes from that style). btnRefresh, when set, is
''' shown in place of that button.
''' </summary>
Public Class BusyAnimationControl
    Inherits Control

    ''' <summary>
    ''' The type-keyed style supplies the template that switches between the progress bar and the
    ''' refresh button.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(BusyAnimationControl), New FrameworkPropertyMetadata(GetType(BusyAnimationControl)))
    End Sub

    ''' <summary>
    ''' Only the template reacts to IsBusy; no callback here changes other state.
    ''' </summary>
    Public Shared ReadOnly IsBusyProperty As DependencyProperty = DependencyProperty.Register("IsBusy", GetType(Boolean), GetType(BusyAnimationControl), New PropertyMetadata(False))
    Public Property IsBusy As Boolean
        Get
            Return CBool(GetValue(IsBusyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsBusyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BusyTextProperty As DependencyProperty = DependencyProperty.Register("BusyText", GetType(String), GetType(BusyAnimationControl), New PropertyMetadata(""))
    Public Property BusyText As String
        Get
            Return CStr(GetValue(BusyTextProperty))
        End Get
        Set(value As String)
            SetValue(BusyTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The property is typed Object, so any content, such as a whole button element, can replace
    ''' the styled refresh button.
    ''' </summary>
    Public Shared ReadOnly btnRefreshProperty As DependencyProperty = DependencyProperty.Register("btnRefresh", GetType(Object), GetType(BusyAnimationControl), New PropertyMetadata(Nothing))
    Public Property btnRefresh As Object
        Get
            Return GetValue(btnRefreshProperty)
        End Get
        Set(value As Object)
            SetValue(btnRefreshProperty, value)
        End Set
    End Property

    Public Shared ReadOnly btnRefreshStyleProperty As DependencyProperty = DependencyProperty.Register("btnRefreshStyle", GetType(Style), GetType(BusyAnimationControl), New PropertyMetadata(Nothing))
    Public Property btnRefreshStyle As Style
        Get
            Return DirectCast(GetValue(btnRefreshStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(btnRefreshStyleProperty, value)
        End Set
    End Property
End Class

''' <summary>
''' A text box that is read-only unless EditMode.
''' </summary>
Public Class ObservableTextBox
    Inherits TextBox

    ''' <summary>
    ''' The default True does not run the callback, which fits because TextBox starts with
    ''' IsReadOnly False. Only later changes to EditMode reach OnEditModeChanged.
    ''' </summary>
    Public Shared ReadOnly EditModeProperty As DependencyProperty = DependencyProperty.Register("EditMode", GetType(Boolean), GetType(ObservableTextBox), New PropertyMetadata(True, AddressOf OnEditModeChanged))
    Public Property EditMode As Boolean
        Get
            Return CBool(GetValue(EditModeProperty))
        End Get
        Set(value As Boolean)
            SetValue(EditModeProperty, value)
        End Set
    End Property

    Private Shared Sub OnEditModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' EditMode is mapped inversely onto IsReadOnly in one direction only: setting IsReadOnly
        ' directly does not update EditMode.
        DirectCast(d, ObservableTextBox).IsReadOnly = Not CBool(e.NewValue)
    End Sub
End Class
