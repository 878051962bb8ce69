' Base view model for grid statistics that group rows by a fixed category property and either
' count them or, once a numeric sum property is dropped in, add up that property per category.
' Subclasses build the actual counter in GetCounter; this class holds both properties, clears Rows
' when the sum choice changes, switches the total between row count and summed values, and records
' both paths in the saved settings.
Imports System.Windows
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls.Converters
Imports pelnevio.Common.WPFControls.StatisticTypes
Imports pelnevio.todoService.Common

Namespace ViewModel.Statistics
Public MustInherit Class GridPropertyCounterBase(Of TData, TOptions As todoService.Behaviors.StatOptionsBase)
    Inherits ViewCountDictionary(Of TData, TOptions)

    Private _CategoryProperty As TodoDataGridItemProperty
    Private _SumProperty As TodoDataGridItemProperty


    Public ReadOnly Property CategoryProperty As TodoDataGridItemProperty
        Get
            Return Me._CategoryProperty
        End Get
    End Property

    Public Property SumProperty As TodoDataGridItemProperty
        Get
            Return Me._SumProperty
        End Get
        Set(value As TodoDataGridItemProperty)
            ' Set returns True only when the value actually changes, so dropping the same property
            ' again does not trigger the options-changed handling.
            If [Set](Function() SumProperty, Me._SumProperty, value) Then
                OnOptionsChanged()
            End If
        End Set
    End Property

    Public Sub New(categoryProperty As TodoDataGridItemProperty)
        _CategoryProperty = categoryProperty
        ' Activator needs TOptions to have a public parameterless constructor; the generic
        ' constraint does not enforce this, so a type without one fails here at runtime.
        Me.Options = Activator.CreateInstance(Of TOptions)()
    End Sub

    Protected Overrides Sub _OnOptionsChanged()
        Me.Rows.Clear()
    End Sub

    Protected Overrides Function GetTotalCount() As Double
        ' In sum mode the total is the sum of the per-category values, e.g. rows holding 2.5 and 4
        ' give 6.5, instead of the base class total.
        If Me.SumProperty IsNot Nothing Then
            Return Me.Rows.[Select](Function(R) R.Count).Sum()
        Else
            Return MyBase.GetTotalCount()
        End If
    End Function

    Dim _CountDropper As DropHandler(Of TodoDataGridItemProperty)
    Public ReadOnly Property CountDropper As DropHandler(Of TodoDataGridItemProperty)
        Get
            If _CountDropper Is Nothing Then _CountDropper = New DropHandler(Of TodoDataGridItemProperty)(AddressOf _OnCountDrop, Nothing, DragDropEffects.Copy)
            Return _CountDropper
        End Get
    End Property

    Dim _SumDropper As DropHandler(Of TodoDataGridItemProperty)
    Public ReadOnly Property SumDropper As DropHandler(Of TodoDataGridItemProperty)
        Get
            ' Built like CountDropper except for the drop target and the p.IsNumeric predicate,
            ' which is passed where CountDropper passes Nothing.
            If _SumDropper Is Nothing Then _SumDropper = New DropHandler(Of TodoDataGridItemProperty)(AddressOf _OnSumDrop, Function(p) p.IsNumeric, DragDropEffects.Copy)
            Return _SumDropper
        End Get
    End Property

    Protected Overridable Sub _OnCountDrop(source As TodoDataGridItemProperty)

    End Sub

    Protected Sub _OnSumDrop(source As TodoDataGridItemProperty)
        Me.SumProperty = source
    End Sub

    ''' <summary>
    ''' Converts a row's cell to a number by trying, in order: a numeric value, the wrapper or its
    ''' inner value as ICountable, a collection's Count, then enumerating any other sequence;
    ''' anything else, including a Nothing inner value, yields 0. A non-numeric string is
    ''' IEnumerable and therefore yields its character count.
    ''' </summary>
    Public Overloads Shared Function GetNumericValue(row As LibraryRowWrapper, source As TodoDataGridItemProperty) As Double
        Dim value = row.GetValue(source.PathInfo)
        If value.IsNumeric Then Return value.Value
        Dim count = TryCast(value, ICountable)
        If count IsNot Nothing Then Return count.Amount
        Dim countableValue = TryCast(value.Value, ICountable)
        If countableValue IsNot Nothing Then Return countableValue.Amount
        Dim nonGenericCollectionValue = TryCast(value.Value, ICollection)
        If nonGenericCollectionValue IsNot Nothing Then Return nonGenericCollectionValue.Count
        Dim nonGenericEnumerableValue = TryCast(value.Value, IEnumerable)
        If nonGenericEnumerableValue IsNot Nothing Then Return nonGenericEnumerableValue.Cast(Of Object).Count
        Return 0
    End Function

    Dim _ExportCommand As New RelayCommand(Sub() Return)

    Public ReadOnly Property ExportCommand As RelayCommand
        Get
            Return _ExportCommand
        End Get
    End Property

    Protected Overrides Function _GetSettings() As todoService.Behaviors.StatSettings
        ' CountPath is always saved, while SumPath and Options are saved only in sum mode, so
        ' options are not stored for plain counting.
        Dim settings = New todoService.Behaviors.StatSettings() With {.CountPath = Me.CategoryProperty.PathInfo.Path}
        If Me.SumProperty IsNot Nothing Then
            settings.SumPath = Me.SumProperty.PathInfo.Path
            settings.Options = Me.Options
        End If

        Return settings
    End Function
End Class
End Namespace
