' Layers behavior dictionaries as a stack and resolves keys through them. It also serves as an
' expression value provider that turns resource names into strings and collects named parameters.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoservice.Behaviors

Namespace Behaviors
Public Class DictionaryStack
    Inherits Stack(Of IDictionary)
    Implements Syrenia.Expressions.IValueProvider


    Public Function GetItem(Of T As {BehaviorBase})(key As String) As T
        Dim item As T = Nothing
        ' Enumerating a Stack runs from the most recently pushed dictionary downward, so upper
        ' layers shadow lower ones with the same key.
        For Each d In Me
            item = d.TryGetItem(Of T)(key)
            If Not item Is Nothing Then Exit For
        Next
        Return item
    End Function

    Public Function GetValue(source As Syrenia.Expressions.IResolvableValue, localValue As Object) As Object _
            Implements Syrenia.Expressions.IValueProvider.GetValue
        Try
            If source.ValueResourceName <> "" Then
                Return GetItem(Of BehaviorBase)(source.ValueResourceName).ToString
            Else
                Return localValue
            End If
        Catch ex As Exception
            Return localValue
        End Try
    End Function

    Private _Parameters As New Dictionary(Of String, Object)

    Public Sub AddParameter(name As String, value As Object) Implements Syrenia.Expressions.IValueProvider.AddParameter
        ' Indexer assignment replaces an existing parameter of the same name instead of throwing.
        _Parameters(name) = value
    End Sub

    Public Function GetParameters() As List(Of Object) Implements Syrenia.Expressions.IValueProvider.GetParameters
        Return _Parameters.Select(Function(v) v.Value).ToList
    End Function

End Class
End Namespace
