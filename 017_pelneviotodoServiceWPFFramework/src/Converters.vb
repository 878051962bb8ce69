' Defines value converters for bindings. DictionaryConverter maps a bound value to an entry in its
' Values table, and IntDictionaryConverter is its Integer-keyed form.
' MultiBindingToGroupWrapperConverter builds a DataGridGroupWrapper from all the bound values.
' DefinitionChoiceConverter turns a stored choice value into display text, using the definition
' field held in its own dependency property. None of them converts back.
Imports System.Globalization
Imports System.Windows
Imports pelnevio.todoService
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.Windows.Data
Imports pelnevio.Common.Logging


''' <summary>
''' Kovertiert einen einfachen Werte => DictKey => DictValue, der in der übergebenen Collection steht.
''' </summary>
''' <typeparam name="TKey">Entsprechend wird konvertiert Key: TKey und value: Object</typeparam>
Public MustInherit Class DictionaryConverter(Of TKey)
    Implements IValueConverter


    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Collection TKey => DictName
    ''' </summary>
    Public Property Values As New Dictionary(Of TKey, Object)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Try
            ' Example with Values {1 → "High"}: a value of 1 returns "High", and a value of 2
            ' returns UnsetValue. Any exception during the lookup is logged and also ends in
            ' UnsetValue, which lets the binding fall back to its fallback or default value.
            If Values.ContainsKey(value) Then
                Return Values(value)
            End If
        Catch ex As Exception
            log.Warn(ex, "Could not find DictValue")
        End Try

        Return DependencyProperty.UnsetValue

    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returning UnsetValue tells the binding there is nothing to write back, so the source
        ' stays unchanged.
        Return DependencyProperty.UnsetValue
    End Function


End Class

Public Class IntDictionaryConverter : Inherits DictionaryConverter(Of Integer)

End Class

<ValueConversion(GetType(Object), GetType(ViewModel.DataGridGroupWrapper))>
Public Class MultiBindingToGroupWrapperConverter : Implements IMultiValueConverter

    'GroupWrapper
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            ' If building the wrapper fails, the binding target receives Nothing and no exception
            ' escapes.
            Return ViewModel.DataGridGroupWrapper.FromValues(values)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

<ValueConversion(GetType(Object), GetType(String))>
Public Class DefinitionChoiceConverter : Inherits DependencyObject : Implements IValueConverter

    ''' <summary>
    ''' SourceDefinition is a dependency property so that it can be a binding target. This is why
    ''' the converter derives from DependencyObject.
    ''' </summary>
    Public Shared ReadOnly SourceDefinitionProperty As DependencyProperty =
        DependencyProperty.Register("SourceDefinition", GetType(Definition.DefinitionFieldBase), GetType(DefinitionChoiceConverter), New PropertyMetadata(Nothing))

    Public Property SourceDefinition() As Definition.DefinitionFieldBase
        Get
            Return GetValue(SourceDefinitionProperty)
        End Get
        Set(ByVal value As Definition.DefinitionFieldBase)
            SetValue(SourceDefinitionProperty, value)
        End Set
    End Property

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try

            ' If SourceDefinition or value is Nothing, or the lookup for value's text yields
            ' nothing usable, the exception is caught and the fixed error text is shown instead.
            Return SourceDefinition.Choices.GetChoiceByValue(value.ToString).ChoiceText

        Catch ex As Exception
            Return "#Fehler"
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
