' Holds a grid group-header value with its display text. Equality and hashing go only by
' DisplayName, so two wrappers with different Values but the same name count as the same group.
' Both IEquatable implementations delegate to the overridden Equals, and ToString returns the name
' for display in the header.
Imports System.Windows
Imports System.Windows.Markup
Imports pelnevio.todoService.Common
Imports Xceed.Wpf.DataGrid

Namespace ViewModel

    ''' <summary>
    ''' Stellt den Wert für den Grid Group-Header bereit.
    ''' </summary>
    Public Class GroupValueWrapper
        Implements IEquatable(Of GroupValueWrapper), IEquatable(Of Object)

        Public Property Value As Object

        Public Property DisplayName As String

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse Not TypeOf (obj) Is GroupValueWrapper Then
                Return False
            End If

            Return CType(obj, GroupValueWrapper).DisplayName.Equals(DisplayName)
        End Function

        Public Overloads Function Equals2(other As GroupValueWrapper) As Boolean Implements IEquatable(Of GroupValueWrapper).Equals
            Return Me.Equals(CType(other, Object))
        End Function

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

        Private Function Equals1(other As Object) As Boolean _
            Implements IEquatable(Of Object).Equals
            ' Equals(other) here binds to the overridden Equals(Object), so both interfaces share
            ' one rule.
            Return Equals(other)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' A wrapper without a name hashes to 0 instead of throwing.
            If DisplayName Is Nothing Then Return 0

            Return DisplayName.GetHashCode
        End Function
    End Class

End Namespace
