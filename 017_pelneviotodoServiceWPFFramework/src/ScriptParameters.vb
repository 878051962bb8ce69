' Groups ScriptParameter objects in a list created on first read. Callers add to that list and
' cannot replace it.
Imports System.Windows

Public Class ScriptParameters
    Inherits DependencyObject


    Private _Parameters As IList(Of ScriptParameter)
    Public ReadOnly Property Parameters() As IList(Of ScriptParameter)
        Get
            If _Parameters Is Nothing Then _Parameters = New List(Of ScriptParameter)

            Return _Parameters
        End Get
    End Property
End Class
