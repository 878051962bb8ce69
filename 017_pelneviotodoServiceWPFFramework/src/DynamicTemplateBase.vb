' Holds WPF helpers for showing view models. ObjectElementTemplate is a dynamic template candidate
' that scores each item by its runtime type and its DisplayStyle. The three value converters are
' one-way only: one turns a flags value into a Boolean, one maps a fraction onto a numeric range,
' and one maps a data state to an icon name string. ScaleConverter keeps state between calls,
' because a converter parameter rewrites its MaxValue.
Imports System.ComponentModel
Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Enumerations
Imports System.Windows.Data

''' <summary>
''' TemplateName and DisplayStyle are plain properties. ItemType is a dependency property, so XAML
''' can bind or set it. _MatchItem reads ItemType and DisplayStyle to rank candidate items.
''' </summary>
Public Class ObjectElementTemplate
    Inherits DynamicTemplateBase(Of ViewModelBase)

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Shared ReadOnly ItemTypeProperty As DependencyProperty = DependencyProperty.Register("ItemType", GetType(Type), GetType(ObjectElementTemplate))
    Public Property TemplateName As String
    Public Property DisplayStyle As SubObjectDisplayStyles

    Public Property ItemType As Type
        Get
            Return DirectCast(GetValue(ItemTypeProperty), Type)
        End Get
        Set(ByVal value As Type)
            SetValue(ItemTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Default Implementation for Matching Item
    ''' </summary>
    ''' <param name="item">Item</param>
    ''' <param name="container">Display Container</param>
    ''' <returns>Match Quality</returns>
    ''' <remarks></remarks>
    Protected Overrides Function _MatchItem(ByVal item As ViewModelBase, ByVal container As DependencyObject,
                                            ByVal selectorContext As Object) As Matches


        ' ItemType must be set, or this throws. A Nothing item is never an instance, so it yields
        ' NotMatching and fe below is never Nothing.
        If Not ItemType.IsInstanceOfType(item) Then
            Return Matches.NotMatching 'not of our ItemType
        End If
        Dim fe As ViewModelBase = item

        ' This check comes before the DefaultStyle check, so every template of this kind rejects a
        ' Hidden item, including a DefaultStyle template.
        If fe.DisplayStyle = SubObjectDisplayStyles.Hidden Then
            Return Matches.NotMatching
        End If

        ' A DefaultStyle template accepts any visible item as SecondaryMatching. A template whose
        ' style equals the item's style ranks DirectlyMatching instead.
        If DisplayStyle = SubObjectDisplayStyles.DefaultStyle Then
            Return Matches.SecondaryMatching
        End If

        ' For example, a template with style X scores an item with style X as DirectlyMatching. It
        ' scores an item with style Y as NotMatching.
        If fe IsNot Nothing AndAlso fe.DisplayStyle = DisplayStyle Then
            Return Matches.DirectlyMatching
        End If

        Return Matches.NotMatching
    End Function
End Class

''' <summary>
''' Reports whether a flags value contains the flag or flags named in the converter parameter.
''' </summary>
<ValueConversion(GetType(ObjectFlags), GetType(Boolean))>
Public Class ObjectFlagConverter
    Implements IValueConverter

    Private Overloads Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim flg As ObjectFlags = CLng(value)
        ' The parameter is parsed by member name, and a comma-separated list such as "A, B"
        ' combines the named flags. The bound value must convert to Long.
        Dim pflg As ObjectFlags = CLng(ObjectFlags.Parse(GetType(ObjectFlags), parameter))

        ' HasFlag is True only when every bit of the parsed parameter is also set in the value. A
        ' parameter that parses to zero therefore always yields True.
        Return flg.HasFlag(pflg)
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The converter works one way only, so bindings that use it must not write back to the
        ' source.
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Maps a value linearly from 0..1 onto MinValue..MaxValue. For example, with MinValue 10, MaxValue
''' 50 and value 0.25, the result is 10 + 0.25 * 40 = 20. The class derives from DependencyObject,
''' so MaxValue can be bound. MinValue is a plain property.
''' </summary>
<ValueConversion(GetType(Double), GetType(Double))>
Public Class ScaleConverter
    Inherits DependencyObject
    Implements IValueConverter
    Public Property MinValue() As Double

    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register("MaxValue", GetType(Double), GetType(ScaleConverter), New PropertyMetadata(Nothing))
    Public Property MaxValue() As Double
        Get
            Return CDbl(GetValue(MaxValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Public Overloads Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
                     Implements IValueConverter.Convert
        ' A non-null parameter overwrites MaxValue on this converter instance. Later conversions
        ' without a parameter keep using that value, even in other bindings that share the
        ' instance.
        If Not parameter Is Nothing Then
            MaxValue = CDbl(parameter)
        End If

        ' Inputs are not clamped. A value of 1.5 with the same range gives 10 + 1.5 * 40 = 70,
        ' which lies beyond MaxValue.
        Return MinValue + CDbl(value) * (MaxValue - MinValue)
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
                     Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Turns a DataStates value into an icon name string for display.
''' </summary>
<ValueConversion(GetType(DBItemMessages.DataStates), GetType(String))>
Public Class ViewObjectStateToIconConverter
    Implements IValueConverter

    Private Shared _Icons As Dictionary(Of DBItemMessages.DataStates, String)

    ''' <summary>
    ''' The table is built once, on first read, and then shared by every instance of the converter.
    ''' </summary>
    Public Shared ReadOnly Property Icons As Dictionary(Of DBItemMessages.DataStates, String)
        Get
            If _Icons Is Nothing Then
                _Icons = New Dictionary(Of DBItemMessages.DataStates, String)
                _Icons(DBItemMessages.DataStates.Undefined) = "help-circle-outline"
                _Icons(DBItemMessages.DataStates.Downloading) = "progress-download"
                _Icons(DBItemMessages.DataStates.Synched) = "circle-slice-1"
                _Icons(DBItemMessages.DataStates.Dirty) = "circle-slice-8"
                _Icons(DBItemMessages.DataStates.Faulty) = "alert-circle-outline"
                _Icons(DBItemMessages.DataStates.Uploading) = "progress-upload"
                _Icons(DBItemMessages.DataStates.Discovered) = "sync"
                _Icons(DBItemMessages.DataStates.Deleting) = "delete-circle-outline"
            End If
            Return _Icons
        End Get
    End Property

    Public Overloads Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing, or anything that is not a DataStates, yields an empty string, so no icon name
        ' is produced.
        If value Is Nothing OrElse TypeOf value IsNot DBItemMessages.DataStates Then
            Return ""
        End If

        ' A DataStates value with no entry in the table, such as an undefined numeric value, makes
        ' the dictionary indexer throw KeyNotFoundException.
        Return Icons(CType(value, DBItemMessages.DataStates))
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
