''' <summary>
''' Holds the observable state shared by counter bags: a title, a description, and the Counted and
''' MaxCount progress values, which subclasses write through the protected fields. It also builds a
''' unique key from a new GUID on first read and keeps it afterwards.
''' </summary>
Public MustInherit Class CounterBagBase
    Inherits GalaSoft.MvvmLight.ObservableObject
    Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel

    Private _UniqueModelKey As String = ""

    Public ReadOnly Property UniqueModelKey As String Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel.UniqueModelKey
        Get
            If _UniqueModelKey = "" Then
                _UniqueModelKey = Guid.NewGuid.ToString()
            End If

            Return _UniqueModelKey
        End Get
    End Property

    Public Property Title As String
    Public Property Description As String
    Protected _Counted, _MaxCount As Long

    Public ReadOnly Property Counted As Long
        Get
            Return _Counted
        End Get
    End Property

    Public ReadOnly Property MaxCount As Long
        Get
            Return _MaxCount
        End Get
    End Property

End Class
