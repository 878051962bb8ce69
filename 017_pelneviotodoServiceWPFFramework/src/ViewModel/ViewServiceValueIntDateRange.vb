' Exposes a field that holds a set of integer-keyed date ranges. The ranges are read from the
' property's stored JSON token and shown through a ViewIntDateRange that keeps a reference back to
' this value, and the edited selections are what gets written back.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel.ViewServiceProperty
Imports Newtonsoft.Json.Linq

Namespace ViewModel
Public Class ViewServiceValueIntDateRange
    Inherits ViewServiceValueBase(Of IntDateRange, ViewIntDateRange, Definition.DefinitionSingularDateRange)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, False, New ViewIntDateRange(New IntDateRange, Nothing))
    End Sub

    Protected Overrides Function GetModelValue() As Result(Of IntDateRange)
        Dim rangeValue As New IntDateRange
        Try
            ' Any failure while reading or deserializing is only logged, and the empty range built
            ' above is returned, so this never yields an empty result; a token without child
            ' values also gives an empty range.
            Dim tokenResult = _SourceViewProperty.GetModelValue(Of JToken)
            If tokenResult.IsEmpty = False AndAlso tokenResult.Value.HasValues Then
                rangeValue.Ranges = tokenResult.Value.Value(Of JArray)("Ranges").ToObject(Of List(Of KeyValuePair(Of Integer, DateRange)))
            End If
        Catch ex As Exception
            log.Warn(ex, "Getting IntDateRange as ModelValue")
        End Try
        Return Result(Of IntDateRange).FromValue(rangeValue)
    End Function
    Public Overrides Function GetViewValueFromModelValue(modelValue As IntDateRange) As ViewIntDateRange
        Return New ViewIntDateRange(modelValue, Me)
    End Function

    Public Overrides Function GetModelValueFromViewValue(sourceValue As ViewIntDateRange) As IntDateRange
        Return sourceValue.Selections
    End Function
End Class
End Namespace
