' Holds the checklist items tied to one progress bar. It writes the sum of TotalValue to the bar's
' Maximum when items are added. While Run polls, it writes the sum of CurrentValue to the bar's
' Value.
Namespace ChecklistProgressbar
Public Class ChecklistItemCollection
    Inherits ObjectModel.ObservableCollection(Of ChecklistItem)

    Private _Host As ProgressBarControl
    Private _Stop As Boolean = False
    Public Sub New(host As ProgressBarControl)
        _Host = host
    End Sub

    Public Function AddItem(label As String, Optional description As String = "", Optional value As Double = 1, Optional halftime As Double = 1) As ChecklistItem

        Dim newItem As New ChecklistItem With {
            .Label = label,
            .TotalValue = value,
            .Description = description,
            .ExpectedHalftimeInSeconds = halftime}
        Add(newItem)
        ' The sum is recomputed from every item, so each added value raises Maximum by that
        ' amount.
        _Host.Maximum = Aggregate i In Me Select i.TotalValue Into Sum()
        Return newItem
    End Function

    Public Sub UpdateProgress()
        _Host.Value = Aggregate i In Me Select i.CurrentValue Into Sum()
    End Sub

    ''' <summary>
    ''' Shadows, not overrides, so the stop flag is set only when Clear is called through this type.
    ''' </summary>
    Public Shadows Sub Clear()
        _Stop = True
        MyBase.Clear()
    End Sub

    Public Sub Reset()
        For Each item As ChecklistItem In Me
            item.Status = ProgressStati.Waiting
        Next
        _Stop = True
    End Sub


    Public Async Function Run() As Task

        _Stop = False
        Do
            Await Task.Delay(50)
            UpdateProgress()
            ' Value equals Maximum only once no item is Working or Waiting, or when Reset or Clear
            ' sets the stop flag.
            If _Stop Or (_Host.Value = _Host.Maximum) Then Exit Do
        Loop


    End Function

End Class

End Namespace
