' Turns a numeric binding value into a Boolean that is True while the value lies below the sum of
' two adjustable breakpoints. Both breakpoints are dependency properties that default to 300, so
' the threshold starts at 600.
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Gibt true zurück wenn breakpoint unterschritten wurde
''' </summary>
<ValueConversion(GetType(Double), GetType(Boolean))>
Public Class BreakPointConverter
    Inherits DependencyObject
    Implements IValueConverter

    ''' <summary>
    ''' Both properties share the default 300, and Convert uses only their sum, so A=200 with B=400
    ''' behaves exactly like the defaults.
    ''' </summary>
    Public Shared ReadOnly BreakPointAProperty As DependencyProperty =
        DependencyProperty.Register("BreakPointA",
            GetType(Double),
            GetType(BreakPointConverter), New PropertyMetadata(CDbl(300)))

    Public Shared ReadOnly BreakPointBProperty As DependencyProperty =
        DependencyProperty.Register("BreakPointB",
            GetType(Double),
            GetType(BreakPointConverter), New PropertyMetadata(CDbl(300)))

    Public Property BreakPointA As Double
        Get
            Return CDbl(GetValue(BreakPointAProperty))
        End Get
        Set(value As Double)
            SetValue(BreakPointAProperty, value)
        End Set
    End Property
    Public Property BreakPointB As Double
        Get
            Return CDbl(GetValue(BreakPointBProperty))
        End Get
        Set(value As Double)
            SetValue(BreakPointBProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A value of 550 against the defaults gives 550 &lt; 600, which is True. A null value converts
    ''' to 0 and also gives True.
    ''' </summary>
    Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Return CDbl(value) < BreakPointA + BreakPointB
        Catch ex As Exception
            ' Text that is not a number, or any other type CDbl cannot read, yields False instead
            ' of an exception.
            Return False
        End Try
    End Function
    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
