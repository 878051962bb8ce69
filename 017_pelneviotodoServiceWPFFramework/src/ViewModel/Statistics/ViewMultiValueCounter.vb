' Counts or sums grid rows by a multi-choice property whose value is a collection of choices, so
' one row can fall into several categories. GetStringsFromPropertyName reads each row's choice
' texts, and ExtrudeValue pairs every text with the row's full sum value; ViewReferenceCounter
' reuses ExtrudeValue.
Imports pelnevio.Common.WPFControls.StatisticTypes
Imports pelnevio.todoService.Common

Namespace ViewModel.Statistics
Public Class ViewMultiValueCounter
    Inherits GridPropertyCounterBase(Of String, todoService.Behaviors.GenericStatOptions)

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Sub New(prop As TodoDataGridItemProperty)
        MyBase.New(prop)

    End Sub

    Protected Overrides Function GetCounter(options As todoService.Behaviors.GenericStatOptions) As CounterEntryBase
        If Me.SumProperty IsNot Nothing Then
            ' A row with choices A and B and a sum value of 10 adds 10 under A and 10 under B, so
            ' the same amount counts once for each choice.
            Dim summator As New MultiCategorySummator(Of LibraryRowWrapper)($"Summe von {Me.SumProperty.Label} über {Me.CategoryProperty.Label}", Function(l, n) ExtrudeValue(GetStringsFromPropertyName(l, Me.CategoryProperty.PathInfo), GridPropertyCounterBase(Of String, todoService.Behaviors.GenericStatOptions).GetNumericValue(l, Me.SumProperty)))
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
            ' A value that is not a sequence of choices, or a failure while reading it, gives an
            ' empty list, so the row falls into no category; failures are logged as warnings.
            Dim choices = TryCast(subject.GetValue(entry).Value, IEnumerable(Of DefinitionChoiceBase))
            If choices IsNot Nothing Then
                Return choices.Select(Function(Choice) Choice.ChoiceText).ToList()
            End If
        Catch ex As Exception
            log.Warn(ex, $"Getting Choices from Property {entry}", Nothing)
        End Try

        Return New List(Of String)()
    End Function

    Friend Shared Function ExtrudeValue(list As List(Of String), val As Double) As List(Of KeyValuePair(Of String, Double))
        ' Every string gets the same value; an empty list gives an empty result.
        Return list.[Select](Of KeyValuePair(Of String, Double))(Function(element) New KeyValuePair(Of String, Double)(element, val)).ToList
    End Function

End Class
End Namespace
