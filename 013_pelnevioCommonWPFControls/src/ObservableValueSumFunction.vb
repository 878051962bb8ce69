' Specializes the Xceed DataGrid sum statistic, handing both property names to the base and
' leaving accumulation to it unchanged.
Imports Xceed.Wpf.DataGrid.Stats

Public Class ObservableValueSumFunction
    Inherits SumFunction


    Sub New(resultPropertyName As String, sourcePropertyName As String)
        MyBase.New(resultPropertyName, sourcePropertyName)

        Dim req = Me.RequiresAccumulation
    End Sub

    Protected Overrides Sub Accumulate(values() As Object)
        MyBase.Accumulate(values)
    End Sub
End Class
