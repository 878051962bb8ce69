' Provides the observable base for one named counter. The generic layer adds counting of a single
' subject, and the non-generic layer keeps the Count, Ignored and HasResults totals. Reset clears
' these after the subclass resets its own value, and PublishResult raises notifications for the
' totals and marks results as available.
Imports pelnevio.todoService.Behaviors

Public MustInherit Class CounterEntryBase(Of TSubject)
    Inherits CounterEntryBase

    Public MustOverride Function CountThisAsync(subject As TSubject) As Task(Of Boolean)

End Class

Public MustInherit Class CounterEntryBase
    Inherits GalaSoft.MvvmLight.ObservableObject

    Public Property Options As StatOptionsBase
    Public Property Name As String

    Public MustOverride Function GetValue() As Object
    Protected MustOverride Sub _Reset()

    Public ReadOnly Property HasResults As Boolean = False
    Protected _Count, _Ignored As Long

    Public ReadOnly Property Count As Long
        Get
            Return _Count
        End Get
    End Property

    Public ReadOnly Property Ignored As Long
        Get
            Return _Ignored
        End Get
    End Property

    ''' <summary>
    ''' The subclass's value reset runs first, and HasResults stays False until the next
    ''' PublishResult.
    ''' </summary>
    Public Sub Reset()
        _Reset()
        MyBase.Set(Function() Count, _Count, 0)
        MyBase.Set(Function() Ignored, _Ignored, 0)
        MyBase.Set(Function() HasResults, _HasResults, False)
    End Sub

    Public Overridable Sub PublishResult()
        RaisePropertyChanged(Function() Count)
        RaisePropertyChanged(Function() Ignored)
        MyBase.Set(Function() HasResults, _HasResults, True)
    End Sub

End Class
