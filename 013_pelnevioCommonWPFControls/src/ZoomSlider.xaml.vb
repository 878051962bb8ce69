' Defines a zoom control whose ZoomFactor is snapped to a grid on every set. TickFrequency counts
' in percent, so its default of 10 makes ZoomFactor a multiple of 0.1. Minimum and Maximum default
' to 0.5 and 2.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for ZoomSlider.xaml
''' </summary>
Public Class ZoomSlider
    Inherits UserControl

    Public Shared ReadOnly TickFrequencyProperty As DependencyProperty = DependencyProperty.Register("TickFrequency", GetType(Double), GetType(ZoomSlider), New PropertyMetadata(10.0))
    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(Double), GetType(ZoomSlider), New PropertyMetadata(50 / 100))
    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(Double), GetType(ZoomSlider), New PropertyMetadata(200 / 100))
    Public Shared ReadOnly ZoomFactorProperty As DependencyProperty = DependencyProperty.Register("ZoomFactor", GetType(Double), GetType(ZoomSlider), New PropertyMetadata(1.0, New PropertyChangedCallback(AddressOf ZoomFactorPropertyChanged), New CoerceValueCallback(AddressOf CoerceZoomFactorProperty)))


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property TickFrequency As Double
        Get
            Return GetValue(TickFrequencyProperty)
        End Get
        Set(value As Double)
            SetValue(TickFrequencyProperty, value)
        End Set
    End Property

    Public Property Minimum As Double
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Double
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property ZoomFactor As Double
        Get
            Return GetValue(ZoomFactorProperty)
        End Get
        Set(value As Double)
            SetValue(ZoomFactorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Coercing again after a change sends the stored value through the snap once more.
    ''' </summary>
    Private Shared Sub ZoomFactorPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        d.CoerceValue(ZoomFactorProperty)
    End Sub

    ''' <summary>
    ''' Rounds to the nearest TickFrequency percent: 1.234 with tick 10 becomes 12.34, rounds to 12,
    ''' and returns 1.2. Math.Round rounds halves to even here, so 1.25 becomes 1.2 rather than 1.3.
    ''' </summary>
    Private Shared Function CoerceZoomFactorProperty(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
        Dim tickFreq = CType(d.GetValue(TickFrequencyProperty), Double)
        Return Math.Round(CType(baseValue, Double) * 100 / tickFreq, 0) * tickFreq / 100
    End Function
End Class
