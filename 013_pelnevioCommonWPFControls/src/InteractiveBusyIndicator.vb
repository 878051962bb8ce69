Imports pelnevio.Common.Utilities
Imports Xceed
Imports System.Windows
Imports GalaSoft.MvvmLight

''' <summary>
''' A busy indicator with a header, timer and progress values. It also has a command that
''' records the user's choice and closes the indicator.
''' </summary>
Public Class InteractiveBusyIndicator
    Inherits Xceed.Wpf.Toolkit.BusyIndicator
#Region " Fields "
    ''' <summary>
    ''' Identifies the <see cref="Footer"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly FooterProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(Footer), GetType(Object), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Identifies the <see cref="Header"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly HeaderProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(Header), GetType(Object), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Identifies the <see cref="HeaderTemplate"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly HeaderTemplateProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(HeaderTemplate), GetType(DataTemplate), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Identifies the <see cref="TimerMax"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly TimerMaxProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(TimerMax), GetType(Double), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Identifies the <see cref="TimerCurrent"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly TimerCurrentProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(TimerCurrent), GetType(Double), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Identifies the <see cref="ProgressCurrent"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly ProgressCurrentProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(ProgressCurrent), GetType(Double), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Identifies the <see cref="ReportsProgress"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly ReportsProgressProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(ReportsProgress), GetType(BusyViewBase.ProgressReporting), GetType(InteractiveBusyIndicator), New PropertyMetadata(BusyViewBase.ProgressReporting.NoProgress))

    ''' <summary>
    ''' Identifies the <see cref="InteractionResult"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly InteractionResultProperty As DependencyProperty = _
        DependencyProperty.Register(NameOf(InteractionResult), GetType(InteractionChoices.InteractionChoice), GetType(InteractiveBusyIndicator), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Created once per instance and always executable. The command parameter is the chosen
    ''' InteractionChoice, so template buttons can pass their choice directly.
    ''' </summary>
    Private _SetInteractionResultCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of InteractionChoices.InteractionChoice)(AddressOf SetInteractionResultExecute)
#End Region ' Fields

#Region " Constructors "
    ''' <summary>
    ''' Static constructor
    ''' </summary>
    Shared Sub New()
        ' This OverrideMetadata call tells the system that this element wants to provide a style that is different than its base class.
        ' This style is defined in themes\generic.xaml
        DefaultStyleKeyProperty.OverrideMetadata(GetType(InteractiveBusyIndicator), New FrameworkPropertyMetadata(GetType(InteractiveBusyIndicator)))
    End Sub
#End Region ' Constructors

#Region " Properties "

    ''' <summary>
    ''' No longer used.
    ''' </summary>
    ''' <value>The footer.</value>
    Public Shadows Property Footer As Object
        Get
            Return GetValue(FooterProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(FooterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' No longer used.
    ''' </summary>
    ''' <value>The header.</value>
    Public Shadows Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shadows hides the base member. Bindings to this type's property see these values, but
    ''' code typed as the base class reaches the base member.
    ''' </summary>
    Public Shadows Property HeaderTemplate As DataTemplate
        Get
            Return GetValue(HeaderTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(HeaderTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value showing how full the TimerCurrent property is
    ''' </summary>
    Public Property TimerMax() As Double
        Get
            ' Read together with TimerCurrent as a fraction. For example, TimerCurrent 3 with
            ' TimerMax 10 is 30% full.
            Return CDbl(GetValue(TimerMaxProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(TimerMaxProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' gets or sets the value indicating current progress on a timed interaction request
    ''' </summary>
    Public Property TimerCurrent() As Double
        Get
            Return CDbl(GetValue(TimerCurrentProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(TimerCurrentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' gets or sets the value indicating that progress is currently being reported
    ''' </summary>
    Public Property ProgressCurrent() As Double
        Get
            Return CDbl(GetValue(ProgressCurrentProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(ProgressCurrentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' gets or sets whether progress is being reported asynchronously
    ''' </summary>
    Public Property ReportsProgress() As BusyViewBase.ProgressReporting
        Get
            ' Defaults to None.
            Return GetValue(ReportsProgressProperty)
        End Get
        Set(ByVal value As BusyViewBase.ProgressReporting)
            SetValue(ReportsProgressProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' gets or sets the result of the interaction request
    ''' </summary>
    Public Property InteractionResult() As InteractionChoices.InteractionChoice
        Get
            Return GetValue(InteractionResultProperty)
        End Get
        Set(ByVal value As InteractionChoices.InteractionChoice)
            SetValue(InteractionResultProperty, value)
        End Set
    End Property
#End Region ' Properties

#Region " Command Fields "

    ''' <summary>
    ''' gets the set interaction result command
    ''' </summary>
    Public ReadOnly Property SetInteractionResultCommand() As CommandWpf.RelayCommand(Of InteractionChoices.InteractionChoice)
        Get
            ' Always returns the same instance, so bindings need no change notification.
            Return _SetInteractionResultCommand
        End Get
    End Property

#End Region ' Command Fields

#Region " Methods "

    ''' <summary>
    ''' Sets the interaction request result
    ''' </summary>
    Private Sub SetInteractionResultExecute(ByVal obj As InteractionChoices.InteractionChoice)
        ' SetCurrentValue keeps any binding on InteractionResult in place, so a two-way bound
        ' source receives the choice.
        SetCurrentValue(InteractionResultProperty, obj)
        ' The result is set first, so anything reacting to IsBusy turning False can already
        ' read the choice.
        IsBusy = False
    End Sub

#End Region ' Methods
End Class
