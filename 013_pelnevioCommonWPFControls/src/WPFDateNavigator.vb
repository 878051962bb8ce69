Imports GalaSoft.MvvmLight

''' <summary>
''' A set of named dates that several controls move together, declared as a XAML resource (the
''' timeline uses the names "TimelineLow" and "TimelineHigh"). A name is created the first time
''' it is read, with today's date.
''' </summary>
Public Class WPFDateNavigator

    Private ReadOnly _Dates As New Dictionary(Of String, NavigationDate)

    Default Public ReadOnly Property Item(name As String) As NavigationDate
        Get
            Dim d As NavigationDate = Nothing
            If Not _Dates.TryGetValue(name, d) Then
                d = New NavigationDate With {.Value = Date.Today}
                _Dates(name) = d
            End If
            Return d
        End Get
    End Property
End Class

''' <summary>
''' One named date of a WPFDateNavigator; bindings follow its Value.
''' </summary>
Public Class NavigationDate
    Inherits ObservableObject

    Private _Value As Date
    Public Property Value As Date
        Get
            Return _Value
        End Get
        Set(value As Date)
            [Set](NameOf(Value), _Value, value)
        End Set
    End Property
End Class
