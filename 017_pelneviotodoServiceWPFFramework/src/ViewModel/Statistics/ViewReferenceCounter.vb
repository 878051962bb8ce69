' Uses the same counting and summing scheme as the multi-value counter, but for properties that
' hold references to other objects, with each referenced object's display name becoming a
' category. A row that references several objects is counted once under each name, or has its sum
' value added under each name.
Imports System.ComponentModel
Imports pelnevio.Common.WPFControls.StatisticTypes
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls.ViewModel.DataGrid
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel.Statistics
Public Class ViewReferenceCounter
    Inherits GridPropertyCounterBase(Of String, todoService.Behaviors.GenericStatOptions)

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Sub New(categoryProperty As TodoDataGridItemProperty)
        MyBase.New(categoryProperty)
    End Sub

    Protected Overrides Function GetCounter(options As todoService.Behaviors.GenericStatOptions) As CounterEntryBase
        If Me.SumProperty IsNot Nothing Then
            ' Reuses ExtrudeValue, so a row referencing X and Y with a sum value of 3 contributes
            ' 3 to X and 3 to Y.
            Dim summator As New MultiCategorySummator(Of LibraryRowWrapper)($"Summe von {Me.SumProperty.Label} über {Me.CategoryProperty.Label}", Function(l, n) ViewMultiValueCounter.ExtrudeValue(GetStringsFromPropertyName(l, Me.CategoryProperty.PathInfo), GridPropertyCounterBase(Of String, todoService.Behaviors.GenericStatOptions).GetNumericValue(l, Me.SumProperty)))
            summator.IgnoreValuePredicate = AddressOf StatHelpers.IgnoreEnum
            Return summator
        Else
            Dim counter As New MultiCategoryCounter(Of LibraryRowWrapper)(Me.CategoryProperty.Label, Function(l, n) GetStringsFromPropertyName(l, Me.CategoryProperty.PathInfo))
            counter.IgnoreValuePredicate = AddressOf StatHelpers.IgnoreEnum
            Return counter
        End If
    End Function

    Public Shared Function GetStringsFromPropertyName(subject As LibraryRowWrapper, entry As PathInfo) As List(Of String)
        Try
            ' ToList runs inside the Try, so a display name that cannot be converted to String is
            ' caught and logged. The row then gets an empty list, the same as any value that is
            ' not a sequence of ViewServiceObject.
            Dim choices = TryCast(subject.GetValue(entry).Value, IEnumerable(Of ViewServiceObject))
            If choices IsNot Nothing Then
                Return choices.Select(Function(Choice) CType(Choice.DisplayName.Value, String)).ToList()
            End If
        Catch ex As Exception
            log.Warn(ex, $"Getting Choices from Property {entry}", Nothing)
        End Try

        Return New List(Of String)()
    End Function
End Class
End Namespace
