' Adapts a list-valued field so that each stored item becomes one entry in a ComparableCollection
' shown for editing. Subclasses supply the per-item conversions in both directions and the
' comparison the collection uses. The collection built on each read becomes the current one and is
' watched: any change to it calls Commit. Building a new collection first unhooks the old one, so
' only the latest collection drives write-back. An empty model value becomes an empty watched
' collection rather than an empty result.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
Public MustInherit Class ViewServiceValueListProxyBase(Of TSingleModelType, TSingleValueType, TCompareType, TDefinition As Definition.DefinitionFieldBase)
    Inherits ViewServiceValueBase(Of List(Of TSingleModelType), ComparableCollection(Of TSingleValueType, TCompareType), TDefinition)
    Implements ICountable


    ''' <summary>
    ''' Thrown by a synchronous item conversion so that the item is skipped instead of failing the
    ''' whole list; the message is the item's ToString.
    ''' </summary>
    Protected Class InvalidSingleValueException
        Inherits Exception

        Public Sub New(value As TSingleModelType)
            MyBase.New(value.ToString)
        End Sub
    End Class

    Public Sub New(SourceViewProperty As ViewServiceProperty, isAsync As Boolean)
        MyBase.New(SourceViewProperty, isAsync, New ComparableCollection(Of TSingleValueType, TCompareType))
    End Sub

    ' _CollectionValue is a komplete collection, which needs to be disposed
    Private _CollectionValue As ComparableCollection(Of TSingleValueType, TCompareType)

    ''' <summary>
    ''' Counts the entries in the current collection, or 0 before any collection has been built.
    ''' </summary>
    Public ReadOnly Property Amount As Integer Implements ICountable.Amount
        Get
            If _CollectionValue Is Nothing Then
                Return 0
            Else
                Return _CollectionValue.Count
            End If
        End Get

    End Property

    Protected Overrides Function GetEmptyValueResult() As Result(Of ComparableCollection(Of TSingleValueType, TCompareType))
        Return Result(Of ComparableCollection(Of TSingleValueType, TCompareType)).FromValue(GetEmptyViewCollection)
    End Function

    ' to be overridden in case we want to use a custom change detection
    Protected Overridable Function _GetViewCollection(items As IEnumerable(Of TSingleValueType)) As ComparableCollection(Of TSingleValueType, TCompareType)
        ' CompareSingleValueTo is handed to the collection so it can compare its entries against
        ' values of TCompareType.
        Return New ComparableCollection(Of TSingleValueType, TCompareType)(AddressOf CompareSingleValueTo, items)
    End Function

    ' to be overridden in case we want to use a custom change detection
    Protected Overridable Function _GetEmptyViewCollection() As ComparableCollection(Of TSingleValueType, TCompareType)
        Return New ComparableCollection(Of TSingleValueType, TCompareType)(AddressOf CompareSingleValueTo)
    End Function


    ''' <summary>
    ''' Detaching the handler stops a replaced collection from calling Commit if it is changed
    ''' later.
    ''' </summary>
    Private Sub DisposeCollection()
        If _CollectionValue IsNot Nothing Then
            RemoveHandler _CollectionValue.CollectionChanged, AddressOf OnCollectionChanged
            _CollectionValue = Nothing
        End If
    End Sub


    Private Function GetViewCollection(items As IEnumerable(Of TSingleValueType)) As ComparableCollection(Of TSingleValueType, TCompareType)
        DisposeCollection()

        _CollectionValue = _GetViewCollection(items)
        AddHandler _CollectionValue.CollectionChanged, AddressOf OnCollectionChanged

        Return _CollectionValue
    End Function

    Private Function GetEmptyViewCollection() As ComparableCollection(Of TSingleValueType, TCompareType)
        DisposeCollection()

        _CollectionValue = _GetEmptyViewCollection()
        AddHandler _CollectionValue.CollectionChanged, AddressOf OnCollectionChanged

        Return _CollectionValue
    End Function

    Private Sub OnCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Commit()
    End Sub

    Public Overridable Function GetSingleViewValueFromSingleModelValue(singleModelValue As TSingleModelType) As TSingleValueType
        Throw New NotImplementedException("GetSingleViewValueFromSingleModelValue must be implemented for synchronous list values")
    End Function
    Public Overridable Function GetSingleViewValueFromSingleModelValueAsync(singleModelValue As TSingleModelType) As Task(Of TSingleValueType)
        Throw New NotImplementedException("GetSingleViewValueFromSingleModelValueAsync must be implemented for asynchronous list values")
    End Function

    Public Overrides Function GetViewValueFromModelValue(modelValue As List(Of TSingleModelType)) As ComparableCollection(Of TSingleValueType, TCompareType)

        Dim bl As New List(Of TSingleValueType)

        ' Items whose conversion throws InvalidSingleValueException are logged and dropped; any
        ' other exception leaves this method and makes the read faulty. For example, model items
        ' a, b and c where b is invalid give a two-entry collection, and converting that
        ' collection back yields only a and c.
        For Each i In modelValue
            Try
                bl.Add(GetSingleViewValueFromSingleModelValue(i))
            Catch icve As InvalidSingleValueException
                log.Warn(icve, "Ignoring Invalid Value")
            End Try
        Next

        Return GetViewCollection(bl)
    End Function

    Public NotOverridable Overrides Async Function GetViewValueFromModelValueAsync(modelValue As List(Of TSingleModelType)) As Task(Of ComparableCollection(Of TSingleValueType, TCompareType))

        ' All item conversions start together and are awaited as a group, and the results keep the
        ' order of the model list. No item is skipped here, so one failing conversion fails the
        ' whole read.
        Dim bl = Await Task.WhenAll(From i In modelValue Select GetSingleViewValueFromSingleModelValueAsync(i))

        Return GetViewCollection(bl)
    End Function

    Public NotOverridable Overrides Function GetModelValueFromViewValue(sourceValue As ComparableCollection(Of TSingleValueType, TCompareType)) As List(Of TSingleModelType)
        ' Nothing entries in the collection are left out of the stored list.
        Return (From singleViewValue In sourceValue Where singleViewValue IsNot Nothing Select GetSingleModelValueFromViewValue(singleViewValue)).ToList
    End Function

    Public MustOverride Function GetSingleModelValueFromViewValue(singleViewValue As TSingleValueType) As TSingleModelType
    Protected MustOverride Function CompareSingleValueTo(value As TSingleValueType, compareTo As TCompareType) As Boolean

    Public Overridable Function GetXElementsFromSingleValue(val As TSingleValueType) As IEnumerable(Of XElement)
        Return {New XElement("Val", val)}
    End Function

    Public Overrides Function GetXElements() As IEnumerable(Of XElement)
        Try
            If Value Is Nothing Then
                Return Enumerable.Empty(Of XElement)()
            End If
            ' Each entry becomes a Selection element wrapping whatever GetXElementsFromSingleValue
            ' returns for it, which by default is a single Val element. An exception while
            ' fetching the value yields no elements.
            Return From Entry In GetValue() Select New XElement("Selection", GetXElementsFromSingleValue(Entry))
        Catch ex As Exception
            Return Enumerable.Empty(Of XElement)()
        End Try
    End Function
End Class
End Namespace
