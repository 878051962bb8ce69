' Predicates that tell statistics code which category values to skip: blank or whitespace-only
' strings, Date.MinValue, and null or empty sequences.
Imports System.Linq

Namespace ViewModel.Statistics

    Public Class StatHelpers
        Public Shared Function IgnoreString(v As String) As Boolean
            Return v Is Nothing OrElse v.Trim.Length = 0
        End Function

        Public Shared Function IgnoreDate(v As Date) As Boolean
            Return v = Date.MinValue
        End Function

        Public Shared Function IgnoreEnum(Of T)(v As IEnumerable(Of T)) As Boolean
            Return v Is Nothing OrElse Not v.Any
        End Function
    End Class

End Namespace
