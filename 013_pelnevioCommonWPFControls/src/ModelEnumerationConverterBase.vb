' Base for binding converters that map a sequence of models to view models, and back, one element
' at a time. Subclasses must supply ModelToViewModel. ConvertBack depends on ViewModelToModel,
' which throws unless a subclass overrides it. Mode decides whether the result is a lazy
' projection or a filled ObservableCollection.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(IEnumerable), GetType(IEnumerable))>
Public MustInherit Class ModelEnumerationConverterBase(Of TModel, TViewModel)
    Inherits DependencyObject
    Implements IValueConverter

    ''' <summary>
    ''' Enumerate returns a deferred Select that calls the mapping again on each enumeration.
    ''' FullQuery runs the mapping once per element into a new ObservableCollection.
    ''' </summary>
    Public Enum EnumerationModes
        Enumerate
        FullQuery
    End Enum

    Public Property Mode As EnumerationModes = EnumerationModes.Enumerate

    Public MustOverride Function ModelToViewModel(model As TModel) As TViewModel
    Public Overridable Function ViewModelToModel(viewmodel As TViewModel) As TModel
        Throw New NotImplementedException()
    End Function

    Public Function ViewModelEnumeration(value As Object) As IEnumerable(Of TViewModel)
        ' Each element is cast to TModel. An element of another type throws InvalidCastException
        ' when the sequence is enumerated, not when this method returns.
        Return CType(value, IEnumerable).Cast(Of Object).Select(Function(v) Me.ModelToViewModel(CType(v, TModel)))
    End Function

    Public Function ModelEnumeration(value As Object) As IEnumerable(Of TModel)
        Return CType(value, IEnumerable).Cast(Of Object).Select(Function(v) Me.ViewModelToModel(CType(v, TViewModel)))
    End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null binding value passes through as Nothing and is never cast to IEnumerable.
        If value Is Nothing Then Return Nothing
        If Mode = EnumerationModes.Enumerate Then Return ViewModelEnumeration(value)

        Return New ObservableCollection(Of TViewModel)(ViewModelEnumeration(value))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If value Is Nothing Then Return Nothing
        If Mode = EnumerationModes.Enumerate Then Return ModelEnumeration(value)

        Return New ObservableCollection(Of TModel)(ModelEnumeration(value))
    End Function
End Class
