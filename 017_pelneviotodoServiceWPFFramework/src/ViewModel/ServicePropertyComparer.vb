' Compares two grid values by casting both to ObservableValueBase and using its CompareTo, through
' one shared instance.
Imports System.Collections
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.FieldDefinitions

Namespace ViewModel
    Public Class ServicePropertyComparer
        Implements System.Collections.IComparer

        Private Shared _Instance As ServicePropertyComparer
        ''' <summary>
        ''' Created on first access; the private constructor keeps this the only instance.
        ''' </summary>
        Public Shared ReadOnly Property Instance As ServicePropertyComparer
            Get
                If _Instance Is Nothing Then _Instance = New ServicePropertyComparer
                Return _Instance
            End Get
        End Property

        Private Sub New()
        End Sub

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Try
                Dim v1 As ObservableValueBase = CType(x, ObservableValueBase)
                Dim v2 As ObservableValueBase = CType(y, ObservableValueBase)
                ' An argument of another type throws InvalidCastException, and a Nothing x throws
                ' when CompareTo is called on it. In both cases the catch returns 0, so such pairs
                ' count as equal.
                Return v1.CompareTo(v2)
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class
End Namespace
