' A view model for a pane that shows a numbered title, a lazily built list of twelve overlapping
' schedule entries with three sub-blocks each, and a command that runs a fuzzy map search. One
' shared counter supplies the pane number at construction and again on each refresh, so all
' instances draw from one sequence.
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public Class NewTestViewModel
    Inherits ConfirmableViewModelBase(Of ObservableString)

    ''' <summary>
    ''' Shared by every instance and starting at 1, so the first pane is numbered 1.
    ''' </summary>
    Private Shared TotalCount As Integer = 1
    Public Class TestItemInner
        Inherits TestItem
    End Class
    Public Class TestItem
        Public Property BeginDate As Date
        Public Property EndDate As Date
        Public Property Links As String
        Public Property Rechts As String
        Public Property Items As IEnumerable(Of TestItemInner)
    End Class

    Private _Items As List(Of TestItem)
    Public ReadOnly Property Items As IEnumerable
        Get
            Dim d As Date = New Date(2018, 10, 15)
            ' The list is built only on the first read and reused afterwards.
            If _Items Is Nothing Then
                _Items = New List(Of TestItem)
                For i As Integer = 1 To 12
                    Dim item As New TestItem With {.Links = "Termin " + i.ToString}
                    item.Rechts = $"{Helpers.RandomNumber(33, 55)} Teilnehmer"
                    item.BeginDate = d.AddDays((i - 1) * 6)
                    ' Each entry spans 12 days minus one second and starts 6 days after the
                    ' previous one, so neighbours overlap; for i=2 it runs from d+6 days to just
                    ' before d+17 days.
                    item.EndDate = d.AddDays((i - 1) * 6 + 11).AddSeconds(-1)
                    item.Items = New List(Of TestItemInner)
                    For i2 As Integer = 1 To 3
                        ' The cast is needed because Items is typed IEnumerable; block i2 runs
                        ' from begin+1..3 days, begin+4..6 or begin+7..9.
                        CType(item.Items, IList).Add(New TestItemInner With {.Links = $"Block {i}-{i2}",
                                                    .BeginDate = item.BeginDate.AddDays((i2 - 1) * 3 + 1),
                                                    .EndDate = item.BeginDate.AddDays((i2 - 1) * 3 + 3)})
                    Next
                    _Items.Add(item)
                Next
                ' Shuffled once, so the order is random but stays stable across later reads.
                _Items.Shuffle
            End If

            Return _Items
        End Get
    End Property

    Public Sub New(desc As ViewModelDescriptorBase)
        ' The target takes the counter value before it is incremented.
        MyBase.New(New ObservableString(TotalCount.ToString), TodoServiceLocator.GetService(Of WorkspaceContext), desc)

        TotalCount += 1
    End Sub

    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Return Task.FromResult("Ich bin Pane Nummer " & Target.Value)
    End Function

    Protected Overrides Function _GetDisplayIcon() As String
        Return "mdi-cow"
    End Function

    <System.Xml.Serialization.XmlType("TestViewModel")>
    Public Class Descriptor
        Inherits ViewModelDescriptorBase

        Public Sub New()
            MyBase.New(GetType(NewTestViewModel))
        End Sub
    End Class

    Protected Overrides Async Function _RefreshAsync() As Task(Of Boolean)
        ' Shows "-" for one second, then takes the next counter value.
        Target.Value = "-"
        Await Task.Delay(1000)
        Target.Value = TotalCount.ToString
        TotalCount += 1

        Return True
    End Function

    Private _SearchMapCommand As New RelayCommand(Of String)(AddressOf SearchMapExecute)

    Public ReadOnly Property SearchMapCommand As RelayCommand(Of String)
        Get
            Return _SearchMapCommand
        End Get
    End Property

    Private Sub SearchMapExecute(param As String)
        MsgBox(AzureMaps.FuzzySearch(param))
    End Sub
End Class
End Namespace
