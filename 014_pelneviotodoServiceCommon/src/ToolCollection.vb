' Holds tools as ToolViewWrapper items along with a current page number, and raises
' PropertyChanged when the page changes.
Imports pelnevio.imDefinition
Imports GalaSoft.MvvmLight
Imports System.ComponentModel

Public Class ToolCollection
    Implements INotifyPropertyChanged

    Private _ToolList As List(Of ToolViewWrapper)
    Public ReadOnly Property ToolList As List(Of ToolViewWrapper)
        Get
            ' Created on first access, so callers never see ToolList as Nothing.
            If _ToolList Is Nothing Then _ToolList = New List(Of ToolViewWrapper)
            Return _ToolList
        End Get
    End Property

    Public Property MaxToolsPerPage As Double = 3

    Public Sub AddTool(ByVal item As ToolBase)
        Dim itmWrapper = New ToolViewWrapper(item, Me)
        With itmWrapper
            ' Pins every third tool by position, using the literal 3 rather than MaxToolsPerPage:
            ' adding to a list of 0, 3 or 6 items pins the first, fourth and seventh tools.
            If ToolList.Count Mod 3 = 0 Then .IsPinned = True
        End With

        ToolList.Add(itmWrapper)

    End Sub

    Private _CurrentPage As Integer = 0
    Public Property CurrentPage As Integer
        Get
            Return Me._CurrentPage
        End Get
        Set(ByVal Value As Integer)
            Me._CurrentPage = Value
            ' Notifies CurrentPageLeft and PageLeft, not CurrentPage itself.
            RaisePropertyChanged("CurrentPageLeft")
            RaisePropertyChanged("PageLeft")
        End Set
    End Property

    Public Function Remove(ByVal item As ToolViewWrapper) As Boolean
        ' Returns False when the wrapper is not in the list.
        Return ToolList.Remove(item)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
