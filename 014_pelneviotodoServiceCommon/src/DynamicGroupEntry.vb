''' <summary>
''' The group an item falls into under a GroupDescriptionDelegate; groups are told apart by Name and
''' sorted on Order, highest first (017 DynamicGroupDescription).
''' </summary>
Public Class DynamicGroupEntry

    Public Sub New(name As String, Optional order As Double = 0)
        Me.Name = name
        Me.Order = order
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Order As Double

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, DynamicGroupEntry)
        Return other IsNot Nothing AndAlso other.Name = Name
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(Name, "").GetHashCode
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
