' Defines a templated drawer control, a headered content control whose look comes from a default
' style keyed on its own type. Dependency properties carry the drawer content, its template, a
' header length and an open fraction. The companion converters turn those values into layout.
' DrawerMarginConverter maps an open fraction and a width to a negative right margin, and
' SideMarginConverter maps one number to a right margin. Two dock converters flip a dock side or
' map it to a rotation angle. When the template is applied, the control looks up an element named
' PART_DrawerContent.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports pelnevio.Common.Logging

Public Class Drawer
    Inherits HeaderedContentControl

    ''' <summary>
    ''' Holds the element found in OnApplyTemplate. It stays Nothing until a template is applied, or
    ''' if no element carries that name.
    ''' </summary>
    Private DrawerContentControl As ContentControl

    Public Overrides Sub OnApplyTemplate()

        ' FindName returns Object, and the assignment converts it implicitly to ContentControl, so
        ' a named element of another type throws here.
        DrawerContentControl =
            Me.FindName("PART_DrawerContent")

    End Sub

    Shared Sub New()

        ' Overriding the default style key makes WPF resolve the theme style keyed by the Drawer
        ' type instead of using HeaderedContentControl's style.
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(Drawer), New FrameworkPropertyMetadata(GetType(Drawer)))

    End Sub

    ''' <summary>
    ''' Template for rendering DrawerContent, much as ContentTemplate renders Content.
    ''' </summary>
    Public Shared ReadOnly DrawerTemplateProperty As DependencyProperty =
        DependencyProperty.Register("DrawerTemplate", GetType(DataTemplate), GetType(Drawer), New PropertyMetadata(Nothing))
    Public Property DrawerTemplate() As DataTemplate
        Get
            Return GetValue(DrawerTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(DrawerTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DrawerContentProperty As DependencyProperty =
        DependencyProperty.Register("DrawerContent", GetType(Object), GetType(Drawer), New PropertyMetadata(Nothing))
    Public Property DrawerContent() As Object
        Get
            Return GetValue(DrawerContentProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(DrawerContentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly HeaderLengthProperty As DependencyProperty =
        DependencyProperty.Register("HeaderLength", GetType(Double), GetType(Drawer), New PropertyMetadata(Nothing))
    Public Property HeaderLength() As Double
        Get
            Return GetValue(HeaderLengthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(HeaderLengthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' OpenValue defaults to 0 and has no coercion, so any Double, including values outside 0 to 1,
    ''' is stored as given.
    ''' </summary>
    Public Shared ReadOnly OpenValueProperty As DependencyProperty =
        DependencyProperty.Register("OpenValue", GetType(Double), GetType(Drawer), New PropertyMetadata(CType(0, Double)))
    Public Property OpenValue() As Double
        Get
            Return GetValue(OpenValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(OpenValueProperty, value)
        End Set
    End Property


End Class

''' <summary>
''' The attribute records the array-of-Double to Thickness shape for tooling; at run time the values
''' still arrive as an Object array.
''' </summary>
<ValueConversion(GetType(Double()), GetType(Thickness))> _
Public Class DrawerMarginConverter
    Implements System.Windows.Data.IMultiValueConverter

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Expects values(0) to be the open fraction and values(1) a width, both convertible to Double.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            Dim openPosition As Double = values(0)
            Dim width As Double = values(1)

            ' Example: an open fraction of 0.25 and a width of 200 give a pushBack of (1 − 0.25) ×
            ' 200 = 150, returned as a right margin of −150. A fraction of 1 gives 0 and a
            ' fraction of 0 gives −200. The result is not clamped, so 1.5 gives +100.
            Dim pushBack As Double = (1 - openPosition) * width
            Return New Thickness(0, 0, -1 * pushBack, 0)
        Catch ex As Exception
            ' Fewer than two values, or an entry that cannot convert to Double such as
            ' DependencyProperty.UnsetValue, lands here. The failure is logged as a warning and
            ' falls through to a zero Thickness rather than throwing into the binding.
            DrawerMarginConverter.log.Warn(ex, "DrawerMargin")
        End Try
        Return New Thickness(0)
    End Function

    ''' <summary>
    ''' Conversion works one way only, so a TwoWay binding through this converter throws when
    ''' writing back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

<ValueConversion(GetType(Double), GetType(Thickness))> _
Public Class SideMarginConverter
    Implements IValueConverter

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' The value reaches the right margin by implicit conversion to Double. Nothing
            ' converts to 0, while a non-numeric value throws, is caught and logged, and yields a
            ' zero Thickness.
            Return New Thickness(0, 0, value, 0)
        Catch ex As Exception
            log.Warn(ex, "SideMargin")
        End Try
        Return New Thickness(0)

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class


Public Class InvertDockingConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' Each side maps to its opposite. Nothing converts to Dock.Left and so yields Right.
            ' An undefined number or a value that fails the cast falls back to Left.
            Select Case CType(value, Dock)
                Case Dock.Left
                    Return Dock.Right
                Case Dock.Right
                    Return Dock.Left
                Case Dock.Top
                    Return Dock.Bottom
                Case Dock.Bottom
                    Return Dock.Top
                Case Else
                    Return Dock.Left
            End Select
        Catch ex As Exception
            Return Dock.Left
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Flipping a side is its own inverse, so ConvertBack simply runs Convert again.
        Return Convert(value, targetType, parameter, culture)
    End Function
End Class

Public Class DockingToRotationConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' Left gives 270 degrees and Right gives 90. Top and Bottom give 0. Nothing converts
            ' to Dock.Left and so gives 270.
            Select Case CType(value, Dock)
                Case Dock.Left
                    Return 270.0
                Case Dock.Right
                    Return 90.0
                Case Else
                    Return 0.0
            End Select
        Catch ex As Exception
            Return Dock.Left
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Convert(value, targetType, parameter, culture)
    End Function
End Class
