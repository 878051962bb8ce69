' Provides WPF value converters and multi-value converters for XAML bindings, plus an attached
' property that stores a converter on an element. Most converters cast the bound value and return
' a fixed fallback when the cast or the work fails, so bad input gives a default instead of an
' exception in the binding engine. Two generic abstract bases supply the shared plumbing: one
' collects and aggregates list items, and one tests enum values, leaving only the varying step to
' subclasses. ColorToBrushConverter reuses the shared string parser on ColorToMediaColorConverter.
' Many ConvertBack methods throw NotImplementedException, so those converters suit one-way
' bindings only.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

''' <summary>
''' Flattens a bound list, including the groups of a grouped CollectionView, into a list of
''' projected TSource values and hands that list to AggregateValues. TItem filters which leaf items
''' take part, TSource is what the projection yields, and TResult is the aggregate returned to the
''' binding.
''' </summary>
Public MustInherit Class AggregateConverterBase (Of TResult, TSource, TItem)

    Implements IValueConverter

    ''' <summary>
    ''' Returned when the bound value is not an IList, and when projection or aggregation throws.
    ''' </summary>
    Protected MustOverride ReadOnly Property DefaultValue () As TResult
    Protected MustOverride Function AggregateValues (items As List (Of TSource)) As TResult


    ''' <summary>
    ''' Uses reflection to read the property named by the ConverterParameter from the item's runtime
    ''' type, then casts that value to TSource. If the parameter names no public property the call
    ''' throws, Convert catches it, and the whole result falls back to DefaultValue.
    ''' </summary>
    Protected Overridable Function Projector (item As TItem, parameter As String) As TSource
        Return CType (item.GetType.GetProperty (parameter).GetValue (item), TSource)
    End Function


    ''' <summary>
    ''' Walks depth first. A CollectionViewGroup entry is expanded through its Items, so nested
    ''' groups at any depth add their leaf items. Entries that are neither groups nor TItem are
    ''' skipped, and a Nothing source adds nothing.
    ''' </summary>
    Private Sub AddItemsRecursive (result As List (Of TSource), source As IList, parameter As String)
        If source IsNot Nothing Then
            For Each item In source
                If TypeOf item Is CollectionViewGroup Then
                    AddItemsRecursive (result, TryCast (item, CollectionViewGroup).Items, parameter)
                ElseIf TypeOf item Is TItem Then
                    result.Add (Projector (CType (item, TItem), parameter))
                End If
            Next
        End If
    End Sub


    Public Function Convert (value As Object,
                             targetType As Type,
                             parameter As Object,
                             culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Starting from the default means non-list input and failures return the same value.
        Dim result = DefaultValue

        If value IsNot Nothing AndAlso TypeOf value Is IList Then
            Dim items As New List (Of TSource)

            Try
                ' The parameter is cast to String here, so a parameter that is not a string throws
                ' inside the Try and also yields the default.
                AddItemsRecursive (items, TryCast (value, IList), CType (parameter, String))
                ' An exception on any single item discards everything collected so far, so a
                ' partial aggregate is never returned.
                result = AggregateValues (items)
            Catch ex As Exception

            End Try
        End If

        Return result
    End Function


    Public Function ConvertBack (value As Object,
                                 targetType As Type,
                                 parameter As Object,
                                 culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class


''' <summary>
''' Because TItem is Object, every non-group item is projected. For example, a ConverterParameter of
''' "Quantity" over items whose Quantity values are 2, 3 and 5 gives 10, and an empty list sums to
''' 0.
''' </summary>
Public Class SumIntegerConverter
    Inherits AggregateConverterBase (Of Integer, Integer, Object)

    Protected Overrides ReadOnly Property DefaultValue As Integer
        Get
            Return 0
        End Get
    End Property


    Protected Overrides Function AggregateValues (items As List (Of Integer)) As Integer
        Return items.Sum
    End Function
End Class


''' <summary>
''' Drops the time of day, so 14:30 on a given day becomes midnight of that day. Values that cannot
''' be converted to DateTime give DateTime.MinValue.
''' </summary>
<ValueConversion(GetType(DateTime), GetType(DateTime))>
Public Class BeginningOfDayConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            Return CType(value, DateTime).Date
        Catch ex As Exception
            Return DateTime.MinValue

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


''' <summary>
''' Negates in both directions, but the fallbacks differ: False from Convert and True from
''' ConvertBack. A Nothing value converts to False under VB rules, so Convert turns it into True.
''' </summary>
<ValueConversion(GetType(Boolean), GetType(Boolean))>
Public Class BooleanInverterConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            Return Not CType(value, Boolean)
        Catch ex As Exception
            Return False

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Try
            Return Not CType(value, Boolean)
        Catch ex As Exception
            Return True

        End Try

    End Function

End Class


''' <summary>
''' Returns an Integer of 0, 1 or 2 rather than an exact count. Counting stops once it passes 1, so
''' 2 means "more than one", and the cost stays constant for large or lazily produced sequences.
''' Null and non-enumerable values give 0.
''' </summary>
<ValueConversion(GetType(IEnumerable), GetType(Boolean))>
Public Class ItemsCountConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            If value IsNot Nothing AndAlso TypeOf value Is IEnumerable Then
                Dim count As Integer = 0

                For Each item In value
                    count += 1
                    If count > 1 Then Exit For
                Next

                Return count
            Else
                Return 0
            End If

        Catch ex As Exception
            Return 0

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


''' <summary>
''' Pulls only the first element and then leaves the loop. An empty sequence, a non-enumerable value
''' or an exception gives Nothing.
''' </summary>
<ValueConversion(GetType(IEnumerable), GetType(Object))>
Public Class FirstItemConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            If value IsNot Nothing AndAlso TypeOf value Is IEnumerable Then
                Dim result As Object = Nothing

                For Each item In value
                    result = item
                    Exit For
                Next

                Return result
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


''' <summary>
''' Combines several bound Booleans under the mode given as the ConverterParameter, returning as
''' soon as the outcome is decided. For the values {False, True}: AnyTrue returns True at index 1,
''' AllTrue returns False at index 0, and NoneTrue returns False at index 1. An empty array gives
''' False for AnyTrue and True for the other two modes.
''' </summary>
Public Class BooleanMultiConverter : Implements IMultiValueConverter

    Public Enum BooleanMultiConversionModes
        AnyTrue
        AllTrue
        NoneTrue
    End Enum

    Public Function Convert(values() As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        Dim conversionMode = BooleanMultiConversionModes.AnyTrue  'default to OR mode

        If parameter IsNot Nothing Then
            ' With no parameter the mode stays AnyTrue; otherwise the parameter must convert to
            ' the enum.
            conversionMode = CType(parameter, BooleanMultiConversionModes)
        End If

        For i As Integer = 0 To values.Length - 1

            If CType (values(i), Boolean) Then
                If conversionMode = BooleanMultiConversionModes.AnyTrue Then
                    Return True
                ElseIf conversionMode = BooleanMultiConversionModes.NoneTrue Then
                    Return False
                End If

            ElseIf conversionMode = BooleanMultiConversionModes.AllTrue Then
                Return False

            End If

        Next

        'finish based results
        If conversionMode = BooleanMultiConversionModes.AnyTrue Then
            ' Reaching this point means no early return fired. For AnyTrue no True was seen; for
            ' AllTrue and NoneTrue no disqualifying value was seen, which is why they share the
            ' True result below.
            Return False
        Else
            Return True
        End If

    End Function

    Public Function ConvertBack(value As Object,
                                targetTypes() As Type,
                                parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class

''' <summary>
''' Maps True to Auto and False to Disabled. Disabled hides the scrollbar and stops scrolling in
''' that direction. Unconvertible values fall back to Auto.
''' </summary>
<ValueConversion(GetType(Boolean), GetType(ScrollBarVisibility))>
Public Class BooleanToScrollbarVisibilityConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            If CType(value, Boolean) Then
                Return ScrollBarVisibility.Auto
            Else
                Return ScrollBarVisibility.Disabled
            End If

        Catch ex As Exception
            Return ScrollBarVisibility.Auto

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


''' <summary>
''' Maps a Boolean to Visible or Collapsed, and Invert swaps the mapping; the condition amounts to
''' value Xor Invert. Collapsed also gives up layout space, unlike Hidden. Conversion failures show
''' the element.
''' </summary>
<ValueConversion(GetType(Boolean), GetType(Visibility))>
Public Class BooleanToVisibilityConverter : Implements IValueConverter

    Public Sub New()
        Me.Invert = False
    End Sub

    Public Property Invert As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Try
            If (CType(value, Boolean) AndAlso Not Invert) OrElse (Not CType(value, Boolean) AndAlso Invert) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        Catch ex As Exception
            Return Visibility.Visible

        End Try

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type,
                                ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack

        Try
            ' Visibility.Visible converts to the Byte 0, so with Invert False, Visible maps back
            ' to True and Hidden or Collapsed map to False; Invert True reverses both. Failures
            ' give True.
            Dim result As Boolean = (CType(value, Byte) = 0) Xor Invert
            Return result

        Catch ex As Exception
            Return True

        End Try

    End Function

End Class

''' <summary>
''' Hands the target a copy of any ICloneable value, so edits in the bound control do not touch the
''' source object. ConvertBack returns DoNothing, so those edits never flow back either. How deep
''' the copy goes depends on the type's own Clone.
''' </summary>
<ValueConversion(GetType(ICloneable), GetType(ICloneable))>
Public Class CloneConverter
    Implements IValueConverter

    ' convert

    Public Function Convert(ByVal value As Object, ByVal targetType As Type,
    ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
    Implements System.Windows.Data.IValueConverter.Convert

        If TypeOf value Is ICloneable Then
            Return CType(value, ICloneable).Clone
        Else
            Return value
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type,
    ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Binding.DoNothing

    End Function

End Class


''' <summary>
''' Turns Nothing into DependencyProperty.UnsetValue. The binding then treats the value as absent
''' and uses the target's FallbackValue or default, instead of passing null to an image source.
''' </summary>
Public Class NullImageConverter
    Implements IValueConverter

    ' Convert
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Binding.DoNothing

    End Function

End Class


<ValueConversion(GetType(Color), GetType(Brush))>
<ValueConversion(GetType(String), GetType(Brush))>
Public Class ColorToBrushConverter
    Implements IValueConverter

    ''' <summary>
    ''' Convert incoming color hex string or media.color to brush
    ''' </summary>
    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo) _
                           As Object Implements IValueConverter.Convert

        ' A Color becomes a brush directly, a string goes through the shared parser, and anything
        ' else, including Nothing, gives a white brush.
        If TypeOf (value) Is Color Then
            Return New SolidColorBrush(CType(value, Color))

        ElseIf TypeOf (value) Is String Then
            Return New SolidColorBrush(ColorToMediaColorConverter.ConvertStringToColor(CType(value, String)))

        Else
            Return New SolidColorBrush(Colors.White)

        End If

    End Function


    ''' <summary>
    ''' Convert incoming brush to media.color
    ''' </summary>
    Public Function ConvertBack(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As Globalization.CultureInfo) _
                                         As Object Implements IValueConverter.ConvertBack

        If TypeOf (value) Is SolidColorBrush Then
            ' Returns a Color, not the original string, so a two-way binding on a string source
            ' receives a Color back.
            Return CType(value, SolidColorBrush).Color
        Else
            Return Nothing
        End If

    End Function

End Class


<ValueConversion(GetType(String), GetType(Color))>
Public Class ColorToMediaColorConverter
    Implements IValueConverter


    ''' <summary>
    ''' Convert incoming color hex string to media.color
    ''' </summary>
    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo) _
                           As Object Implements IValueConverter.Convert

        ' Non-string input gives White, matching the parser's own fallback.
        If TypeOf (value) Is String Then
            Return ConvertStringToColor(CStr(value))

        Else
            Return Colors.White

        End If

    End Function


    ''' <summary>
    ''' Convert incoming media.color to color hex string
    ''' </summary>
    Public Function ConvertBack(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As Globalization.CultureInfo) _
                                         As Object Implements IValueConverter.ConvertBack

        If TypeOf (value) Is Color Then
            Dim c = CType(value, Color)
            ' Color.ToString gives the "#AARRGGBB" form; for example, Colors.Red gives
            ' "#FFFF0000", which ConvertStringToColor can parse again.
            Return c.ToString
        Else
            Return Nothing
        End If

    End Function


    'converter from color string ("#ffffff") to mediacolor
    Public Shared Function ConvertStringToColor(s As String) As Color

        ' Every failure path, including an unknown palette name and text the parser rejects, ends
        ' in White. The final Return covers input that takes neither branch.
        Try
            If s <> "" Then

                ' A leading "!" switches to a lookup by name. The rest of the string must be an
                ' MDColor.MDColorNames member name; Enum.Parse compares it case-sensitively by
                ' default, and the Color of that MDColor entry is used.
                If Left(s, 1) = "!" Then
                    'crazymode: special mode for palette colors
                    Return MDColor.MDColor(DirectCast([Enum].Parse(GetType(MDColor.MDColorNames), Mid(s, 2)), MDColor.MDColorNames)).Color
                Else
                    ' Otherwise ColorConverter handles hex forms such as "#ffffff" or "#80ff0000"
                    ' as well as named colors such as "Red".
                    Return CType(ColorConverter.ConvertFromString(s), Color)
                End If

            End If
        Catch
            Return Colors.White
        End Try

        Return Colors.White

    End Function

End Class


''' <summary>
''' Adds the bound values as Doubles. The first value is the starting total, and later values are
''' added only when they are boxed Doubles; others are skipped. For example, {10.0, 5.0, "x", 2.5}
''' gives 17.5.
''' </summary>
Public Class AddConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        Try
            ' The first value does not get the Double type check used for the rest. If it cannot
            ' be converted, the catch returns 0.0.
            Dim result As Double = values(0)
            For index As Integer = 1 To values.Length - 1
                If TypeOf (values(index)) Is Double Then
                    result += CDbl(values(index))
                End If
            Next

            Return result
        Catch ex As Exception
            Return 0.0
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class


''' <summary>
''' Passes values through unchanged on the way in. On the way back, Nothing becomes -1, so clearing
''' the selection writes -1 to the source instead of Nothing.
''' </summary>
<ValueConversion(GetType(Object), GetType(Object))>
Public Class ComboBoxNullConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return value
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then
            Return -1
        Else
            Return value
        End If
    End Function

End Class


Public Class ConverterHelper

    ''' <summary>
    ''' Attached property named "ValueConverter", with a default of Nothing, that can hold an
    ''' IValueConverter on any DependencyObject. The Get and Set accessors below follow the naming
    ''' pattern XAML needs to resolve attached properties.
    ''' </summary>
    Public Shared ReadOnly ValueConverterProperty As DependencyProperty = DependencyProperty.RegisterAttached("ValueConverter", GetType(IValueConverter), GetType(ConverterHelper), New PropertyMetadata(Nothing))

    Public Shared Function GetValueConverter(element As DependencyObject) As IValueConverter

        ' Both accessors reject a Nothing element before touching the property.
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CType(element.GetValue(ValueConverterProperty), IValueConverter)

    End Function


    Public Shared Sub SetValueConverter(element As DependencyObject, value As IValueConverter)

        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(ValueConverterProperty, value)

    End Sub


End Class


''' <summary>
''' Delegates both directions to the shared DateToDouble and DoubleToDate utilities, and
''' DoubleToDateConverter below mirrors it. Convert is Private but is still called through the
''' IValueConverter interface.
''' </summary>
<ValueConversion(GetType(DateTime), GetType(Double))>
Public Class DateToDoubleConverter : Implements IValueConverter

    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Return pelnevio.todoService.Common.Utilities.DateToDouble(CType(value, DateTime))

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Return pelnevio.todoService.Common.Utilities.DoubleToDate(CDbl(value))

    End Function

End Class


<ValueConversion(GetType(Double), GetType(DateTime))>
Public Class DoubleToDateConverter : Implements IValueConverter

    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Return pelnevio.todoService.Common.Utilities.DoubleToDate(CType(value, Double))

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Return pelnevio.todoService.Common.Utilities.DateToDouble(CDate(value))

    End Function

End Class


<ValueConversion(GetType(ITimelineItem), GetType(Visibility))>
Public Class TimelineItemVisibilityConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Non-items and Nothing are collapsed.
        If value IsNot Nothing AndAlso TypeOf (value) Is ITimelineItem Then
            Dim item As ITimelineItem = TryCast(value, ITimelineItem)

            ' Year 1 with equal begin and end dates matches the default DateTime.MinValue in both
            ' fields, meaning neither date was set. A zero-length item in any other year stays
            ' Visible.
            If item.BeginDate = item.EndDate AndAlso item.BeginDate.Year = 1 Then
                Return Visibility.Collapsed
            End If

            Return Visibility.Visible

        Else
            Return Visibility.Collapsed

        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class

''' <summary>
''' Chooses white or black text for a given background, based on weighted brightness.
''' </summary>
Public Class IdealForegroundColorConverter : Implements IValueConverter

    Private Function IdealTextColor(bg As Color) As Color

        Dim nThreshold As Integer = 105
        ' Green weighs most and blue least, and the Double result is rounded into an Integer on
        ' assignment. For a white background: 255*0.299 + 255*0.587 + 255*0.114 = 255.
        Dim bgDelta As Integer = (bg.R * 0.299) + (bg.G * 0.587) + (bg.B * 0.114)
        Dim foreColor As Integer = (255 - bgDelta)

        ' foreColor >= 105 holds exactly when brightness is 150 or less. White gives 0 and so
        ' Black text; mid grey at 128 gives 127 and so White text.
        If foreColor >= nThreshold Then
            Return Colors.White
        Else
            Return Colors.Black
        End If

    End Function


    ''' <summary>
    ''' A brush comes back as a brush and a Color as a Color. Anything else, including Nothing,
    ''' gives the Color Black, even when the target expects a brush.
    ''' </summary>
    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If value IsNot Nothing Then
            If TypeOf (value) Is SolidColorBrush Then
                Return New SolidColorBrush(IdealTextColor(CType(value, SolidColorBrush).Color))

            ElseIf TypeOf (value) Is Color Then
                Return IdealTextColor(CType(value, Color))

            End If

        End If

        Return Colors.Black

    End Function


    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class


<ValueConversion(GetType(String), GetType(DateTime))>
Public Class JSONDateConverter : Implements IValueConverter

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)


    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Try
            ' DateTime.Parse uses the current culture, not the culture argument. A Nothing value
            ' reaches Parse as Nothing and throws, so it also yields MinValue after the warning is
            ' logged.
            Return DateTime.Parse(CStr(value))
        Catch ex As Exception
            log.Warn(ex, "When converting JSON to DateTime", Nothing)
            Return DateTime.MinValue
        End Try

    End Function


    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Try
            ' Serializes through a Json.NET token, so the text follows Json.NET's own date
            ' formatting. A failure returns a marker string for display rather than a date.
            Return Newtonsoft.Json.Linq.JToken.FromObject(CType(value, Date)).ToString()
        Catch ex As Exception
            log.Warn(ex, "When converting DateTime to JSON", Nothing)
            Return "#DateConversionFailed"
        End Try

    End Function

End Class


<ValueConversion(GetType(DateTime), GetType(DateTime))>
Public Class EndOfDayConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            ' Moves to the last whole second of the same day: 14:30 on some day becomes 23:59:59
            ' that day, and any fraction of a second is dropped. The last day of the DateTime
            ' range overflows in AddDays and gives MinValue.
            Return CType(value, DateTime).Date.AddDays(1).AddSeconds(-1)
        Catch ex As Exception
            Return DateTime.MinValue

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class

''' <summary>
''' Counts elements. An ICollection uses Count without enumerating; any other IEnumerable is walked
''' to the end, and a string counts its characters. Null and non-enumerable values give 0, and -1
''' means enumeration threw.
''' </summary>
<ValueConversion(GetType(IEnumerable), GetType(Integer))>
Public Class EnumerableCountConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim collection = TryCast(value, ICollection)
        If collection IsNot Nothing Then
            Return collection.Count
        Else
            Dim enumerable = TryCast(value, IEnumerable)
            If enumerable Is Nothing Then
                Return 0
            Else
                Dim enumerator As IEnumerator = Nothing
                Try
                    Dim count = 0
                    enumerator = enumerable.GetEnumerator()
                    While enumerator.MoveNext()
                        count += 1
                    End While
                    Return count
                Catch ex As Exception
                    Return -1
                Finally
                    ' The enumerator is disposed whether counting finishes or fails, when it
                    ' implements IDisposable.
                    TryCast(enumerator, IDisposable)?.Dispose()
                End Try
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

<ValueConversion(GetType(System.Enum), GetType(Boolean))>
Public Class EnumMatchToBooleanConverter : Implements IValueConverter

    ''' <summary>
    ''' Compares the ToString text of the value with the parameter, ignoring case. This suits radio
    ''' buttons bound to one enum with the member name as parameter. A combined flags value matches
    ''' only its full text, such as "A, B", and not a single member.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing Then Return False
        Dim enumValue As String = value.ToString()
        Dim targetValue As String = parameter.ToString()
        Return enumValue.Equals(targetValue, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing OrElse parameter Is Nothing Then Return Nothing
        Dim useValue As Boolean = CType(value, Boolean)
        Dim targetValue As String = parameter.ToString()
        ' Checking a button parses the parameter into the target enum type. Unchecking returns
        ' Nothing instead of another member.
        If useValue Then Return [Enum].Parse(targetType, targetValue)
        Return Nothing
    End Function

End Class

Public MustInherit Class EnumConverterBase (Of T) : Implements IValueConverter

    ''' <summary>
    ''' Tests only when the value is of type T and the parameter is a String. Any other case gives
    ''' False without calling the subclass.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If value Is Nothing OrElse parameter Is Nothing Then
            Return False
        ElseIf TypeOf (value) Is T AndAlso TypeOf (parameter) Is String Then
            Return _FlagMatches(CType(value, T), CType (parameter, String))
        Else
            Return False
        End If

    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function


    Public MustOverride Function _FlagMatches(valueToTest As T, flagToTest As String) As Boolean

End Class

<ValueConversion(GetType(ViewModelFlags), GetType(Boolean))>
Public Class ObjectViewModelFlagsConverter : Inherits EnumConverterBase (Of ViewModelFlags)
    Public Overrides Function _FlagMatches(valueToTest As ViewModelFlags, flagToTest As String) As Boolean
        ' Parses the parameter as a ViewModelFlags member name and checks that all its bits are
        ' set in the value. A member whose value is 0 therefore matches every value, because
        ' HasFlag(0) is always True.
        Return valueToTest.HasFlag (CType ([Enum].Parse (GetType (ViewModelFlags), flagToTest), ViewModelFlags))
    End Function
End Class
