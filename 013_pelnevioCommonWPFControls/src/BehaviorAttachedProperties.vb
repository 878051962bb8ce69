' Two ScrollViewer subclasses expose a lazily built ICommand whose parameter is a ScrollingRequest
' value naming a direction and a step size. The command's CanExecute compares the current offset
' with the scrollable range, so a direction is disabled once its edge is reached.
' SmartScrollViewer scrolls itself, or raises ScrollRequested instead when FireEvents is set.
' SmartScrollerDepr forwards every scroll to a ScrollViewer found in its template, so its command
' works only after OnApplyTemplate has located that part.
Imports System.Windows
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight.CommandWpf

''' <summary>
''' The ScrollingCapability value is only stored here; scrolling and CanExecute decisions rely on
''' the offsets alone.
''' </summary>
Public Class SmartScrollViewer
    Inherits ScrollViewer

    Private _MakeSpaceForScrollControls As Boolean

    ''' <summary>
    ''' The declared argument type is EventArgs, but ScrollExecute passes a ScrollRequestEventArgs,
    ''' so handlers cast e to read ScrollDirection.
    ''' </summary>
    Public Event ScrollRequested(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Indicates the capability of this scroller. It might differ from the ScrollViewer ScrollingCapability
    ''' </summary>
    ''' <remarks>This is because a sub-element might have the capability to scroll infinitly, while being contained in a scroller that only scroll a limited range</remarks>
    Public Enum ScrollingCapabilities As Integer
        Restricted
        UpInfinite
        DownInfinite
        BothInfinite
    End Enum

    Public Shared ReadOnly ScrollingCapabilityProperty As DependencyProperty = DependencyProperty.Register("ScrollingCapability", GetType(ScrollingCapabilities), GetType(SmartScrollViewer), New PropertyMetadata(ScrollingCapabilities.Restricted))

    ''' <summary>
    ''' When True, ScrollExecute raises ScrollRequested instead of moving the content.
    ''' </summary>
    Public Shared ReadOnly FireEventsProperty As DependencyProperty = DependencyProperty.Register("FireEvents", GetType(Boolean), GetType(SmartScrollViewer), New PropertyMetadata(Nothing))

    Public Shadows Property ScrollingCapability As ScrollingCapabilities
        Get
            Return GetValue(ScrollingCapabilityProperty)
        End Get
        Set(value As ScrollingCapabilities)
            SetValue(ScrollingCapabilityProperty, value)
        End Set
    End Property

    Public Shadows Property FireEvents As Boolean
        Get
            Return GetValue(FireEventsProperty)
        End Get
        Set(value As Boolean)
            SetValue(FireEventsProperty, value)
        End Set
    End Property


    Public Enum ScrollingRequest
        ScrollUp
        ScrollUpFast
        ScrollTop
        ScrollDown
        ScrollDownFast
        ScrollBottom
        ScrollLeft
        ScrollLeftFast
        ScrollStart
        ScrollRight
        ScrollRightFast
        ScrollEnd
    End Enum

    Private _ScrollCommand As RelayCommand(Of Object)

    ''' <summary>
    ''' The command is created on first read and the same instance is returned afterwards, so
    ''' bindings and CanExecute checks share one command object.
    ''' </summary>
    Public ReadOnly Property ScrollCommand As Input.ICommand
        Get
            If _ScrollCommand Is Nothing Then _ScrollCommand = New RelayCommand(Of Object)(AddressOf ScrollExecute, AddressOf ScrollCanExecute)
            Return _ScrollCommand
        End Get
    End Property

    ''' <summary>
    ''' Auto counts as visible even when the content fits and WPF hides the bar, so this reports the
    ''' configured policy rather than what is on screen.
    ''' </summary>
    Public ReadOnly Property IsHorizontalScrollerVisible As Boolean
        Get
            Return (HorizontalScrollBarVisibility = ScrollBarVisibility.Visible) Or (HorizontalScrollBarVisibility = ScrollBarVisibility.Auto)
        End Get
    End Property

    ''' <summary>
    ''' As with the horizontal check, Auto counts as visible regardless of content size.
    ''' </summary>
    Public ReadOnly Property IsVerticalScrollerVisible As Boolean
        Get
            Return (VerticalScrollBarVisibility = ScrollBarVisibility.Visible) Or (VerticalScrollBarVisibility = ScrollBarVisibility.Auto)
        End Get
    End Property

    Public Property MakeSpaceForScrollControls As Boolean
        Get
            Return _MakeSpaceForScrollControls
        End Get
        Set(value As Boolean)
            _MakeSpaceForScrollControls = value
        End Set
    End Property

    ''' <summary>
    ''' The parameter is converted with CType, so a Nothing parameter becomes the enum's zero value,
    ''' ScrollUp, and a value of another type throws.
    ''' </summary>
    Private Function ScrollCanExecute(parameter As Object) As Boolean
        Dim request As ScrollingRequest = CType(parameter, ScrollingRequest)
        Dim canExecute As Boolean

        ' Example: with VerticalOffset 0 and ScrollableHeight 120, the up requests report False
        ' and the down requests True; at offset 120 this reverses.
        Select Case request
            Case ScrollingRequest.ScrollUp, ScrollingRequest.ScrollUpFast, ScrollingRequest.ScrollTop
                canExecute = (VerticalOffset > 0)
            Case ScrollingRequest.ScrollDown, ScrollingRequest.ScrollDownFast, ScrollingRequest.ScrollBottom
                canExecute = (VerticalOffset < ScrollableHeight)
            Case ScrollingRequest.ScrollLeft, ScrollingRequest.ScrollLeftFast, ScrollingRequest.ScrollStart
                canExecute = HorizontalOffset > 0
            Case ScrollingRequest.ScrollRight, ScrollingRequest.ScrollRightFast, ScrollingRequest.ScrollEnd
                canExecute = HorizontalOffset < ScrollableWidth
            ' Any integer outside the defined request values lands here and disables the command.
            Case Else
                canExecute = False
        End Select

        Return canExecute
    End Function

    ''' <summary>
    ''' Unlike ScrollCanExecute, this relies on an implicit conversion from Object to the enum.
    ''' </summary>
    Private Sub ScrollExecute(parameter As Object)
        Dim request As ScrollingRequest = parameter

        ' In event mode no scrolling happens here; a handler of ScrollRequested must perform or
        ' redirect it.
        If FireEvents Then
            RaiseEvent ScrollRequested(Me, New ScrollRequestEventArgs() With {.ScrollDirection = request})
        Else
            ' "Fast" requests move by a page, plain ones by a line, and Top/Bottom/Start/End jump
            ' to the extreme offset; an undefined request does nothing.
            Select Case request
                Case ScrollingRequest.ScrollUp
                    Me.LineUp()
                Case ScrollingRequest.ScrollUpFast
                    Me.PageUp()
                Case ScrollingRequest.ScrollTop
                    Me.ScrollToTop()
                Case ScrollingRequest.ScrollDown
                    Me.LineDown()
                Case ScrollingRequest.ScrollDownFast
                    Me.PageDown()
                Case ScrollingRequest.ScrollBottom
                    Me.ScrollToBottom()
                Case ScrollingRequest.ScrollLeft
                    Me.LineLeft()
                Case ScrollingRequest.ScrollLeftFast
                    Me.PageLeft()
                Case ScrollingRequest.ScrollStart
                    Me.ScrollToLeftEnd()
                Case ScrollingRequest.ScrollRight
                    Me.LineRight()
                Case ScrollingRequest.ScrollRightFast
                    Me.PageRight()
                Case ScrollingRequest.ScrollEnd
                    Me.ScrollToRightEnd()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Overriding DefaultStyleKey makes WPF look up a style keyed by this type instead of applying
    ''' ScrollViewer's default style.
    ''' </summary>
    Shared Sub New()
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(SmartScrollViewer), New FrameworkPropertyMetadata(GetType(SmartScrollViewer)))

    End Sub

End Class

Public Class ScrollRequestEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Holds the request passed to the command, unchanged.
    ''' </summary>
    Public Property ScrollDirection As SmartScrollViewer.ScrollingRequest
End Class

''' <summary>
''' The attribute declares the template part that OnApplyTemplate looks up by the same name.
''' </summary>
<TemplatePart(Name:="PART_ScrollViewerControl", Type:=GetType(System.Windows.Controls.ScrollViewer))>
Public Class SmartScrollerDepr
    Inherits System.Windows.Controls.ScrollViewer

    ''' <summary>
    ''' Stays Nothing until a template containing a ScrollViewer named PART_ScrollViewerControl is
    ''' applied; the command and ScrollToVerticalOffset act on this element, not on the control
    ''' itself.
    ''' </summary>
    Private PART_ScrollViewerControl As System.Windows.Controls.ScrollViewer

    ''' <summary>
    ''' Indicates the capability of this scroller. It might differ from the ScrollViewer ScrollingCapability
    ''' </summary>
    ''' <remarks>This is because a sub-element might have the capability to scroll infinitly, while being contained in a scroller that only scroll a limited range</remarks>
    Public Enum ScrollingCapabilities As Integer
        Restricted
        UpInfinite
        DownInfinite
        BothInfinite
    End Enum

    Public Shared ReadOnly ScrollingCapabilityProperty As DependencyProperty = DependencyProperty.Register("ScrollingCapability", GetType(ScrollingCapabilities), GetType(SmartScrollerDepr), New PropertyMetadata(ScrollingCapabilities.Restricted))

    ''' <summary>
    ''' Only vertical requests exist for this control; CanExecute rejects anything else.
    ''' </summary>
    Public Enum ScrollingRequest
        ScrollUp
        ScrollUpFast
        ScrollTop
        ScrollDown
        ScrollDownFast
        ScrollBottom
    End Enum

    Private _ScrollCommand As RelayCommand(Of Object)

    Public ReadOnly Property ScrollCommand As Input.ICommand
        Get
            If _ScrollCommand Is Nothing Then _ScrollCommand = New RelayCommand(Of Object)(AddressOf ScrollExecute, AddressOf ScrollCanExecute)
            Return _ScrollCommand
        End Get
    End Property

    ''' <summary>
    ''' TryCast leaves the field Nothing when the part is absent or is not a ScrollViewer, and each
    ''' template reapplication replaces the reference.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()

        MyBase.OnApplyTemplate()

        ' Getting the parts
        PART_ScrollViewerControl = TryCast(Me.GetTemplateChild("PART_ScrollViewerControl"), System.Windows.Controls.ScrollViewer)

    End Sub

    ''' <summary>
    ''' ScrollViewer here resolves to the private property, so this scrolls the template part and
    ''' throws when the part has not been found.
    ''' </summary>
    Public Sub ScrollToVerticalOffset(offset As Double)
        ScrollViewer.ScrollToVerticalOffset(offset)
    End Sub

    ''' <summary>
    ''' This throws until OnApplyTemplate has found PART_ScrollViewerControl, or if the template
    ''' lacks it. CanExecute checks the part first and reports False in that state.
    ''' </summary>
    Private ReadOnly Property ScrollViewer As System.Windows.Controls.ScrollViewer
        Get
            If PART_ScrollViewerControl Is Nothing Then
                Throw New ArgumentException("Could not access ScrollViewer")
            End If
            Return PART_ScrollViewerControl
        End Get
    End Property


    Public Shadows Property ScrollingCapability As ScrollingCapabilities
        Get
            Return GetValue(ScrollingCapabilityProperty)
        End Get
        Set(value As ScrollingCapabilities)
            SetValue(ScrollingCapabilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The part check comes before any use of the ScrollViewer property, so querying the command
    ''' before the template is applied yields False instead of an exception.
    ''' </summary>
    Private Function ScrollCanExecute(parameter As Object) As Boolean
        Dim request As ScrollingRequest = CType(parameter, ScrollingRequest)
        Dim canExecute As Boolean

        If PART_ScrollViewerControl Is Nothing Then Return False

        Select Case request
            Case ScrollingRequest.ScrollUp, ScrollingRequest.ScrollUpFast, ScrollingRequest.ScrollTop
                canExecute = (ScrollViewer.VerticalOffset > 0)
            Case ScrollingRequest.ScrollDown, ScrollingRequest.ScrollDownFast, ScrollingRequest.ScrollBottom
                ' Example: a part with VerticalOffset 40 and ScrollableHeight 40 enables only the
                ' up requests.
                canExecute = (ScrollViewer.VerticalOffset < ScrollViewer.ScrollableHeight)
            Case Else
                canExecute = False
        End Select

        Return canExecute

    End Function

    ''' <summary>
    ''' This has no part check, so executing the command before the template supplies the part
    ''' throws from the ScrollViewer property.
    ''' </summary>
    Private Sub ScrollExecute(parameter As Object)
        Dim request As ScrollingRequest = CType(parameter, ScrollingRequest)
        ' The property is evaluated once for the With block, so every call below targets the same
        ' part instance.
        With ScrollViewer
            Select Case request
                Case ScrollingRequest.ScrollUp
                    .LineUp()
                Case ScrollingRequest.ScrollUpFast
                    .PageUp()
                Case ScrollingRequest.ScrollTop
                    .ScrollToTop()
                Case ScrollingRequest.ScrollDown
                    .LineDown()
                Case ScrollingRequest.ScrollDownFast
                    .PageDown()
                Case ScrollingRequest.ScrollBottom
                    .ScrollToBottom()
            End Select
        End With
    End Sub

    ''' <summary>
    ''' As for SmartScrollViewer, the default style is looked up by this type, and that style's
    ''' template is expected to contain the named ScrollViewer part.
    ''' </summary>
    Shared Sub New()
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(SmartScrollerDepr), New FrameworkPropertyMetadata(GetType(SmartScrollerDepr)))

    End Sub

End Class
