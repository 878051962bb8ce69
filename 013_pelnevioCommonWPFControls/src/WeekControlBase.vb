' UserControl base that lazily builds a WeekList and reports property changes to bindings.
Imports System.ComponentModel
Imports GridExtra.Wpf

Public Class WeekControlBase
    Inherits UserControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private _Weeks As WeekList
    Public ReadOnly Property Weeks As WeekList
        Get
            ' Built on first read; change notifications for LowestDate and HighestDate are raised
            ' then, so bindings to those names re-read.
            If _Weeks Is Nothing Then
                _Weeks = MakeWeekList()
                RaisePropertyChanged("LowestDate")
                RaisePropertyChanged("HighestDate")
            End If
            Return _Weeks
        End Get
    End Property
    Protected Overridable Function MakeWeekList() As WeekList
        ' Default list starts from today's date with Monday as first day; subclasses override this
        ' to change it.
        Return New WeekList(Date.Now.Date, DayOfWeek.Monday)
    End Function
End Class
