''' <summary>
''' Wraps a ToolBase for a paged ToolCollection and recomputes its position from the collection's
''' ToolList on every read. Order counts tools with the same pinned state up to this one. Page
''' divides that count by MaxToolsPerPage, and IsBottom marks the last unpinned tool on a page.
''' Equality uses a lazily created Guid, so it follows the wrapper instance rather than the tool.
''' Two relay commands either switch the collection to this tool's page or remove the wrapper.
''' Changing IsPinned raises notices for all the position properties derived from it.
''' </summary>
Public Class ToolViewWrapper
    Implements ComponentModel.INotifyPropertyChanged
    Private _ID As Guid
    Private ReadOnly Property ID As Guid
        Get
            ' Created on first read, so every wrapper gets its own ID and two wrappers of the same
            ' tool never compare equal.
            If _ID = Guid.Empty Then
                _ID = Guid.NewGuid
            End If
            Return _ID
        End Get
    End Property
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim w As ToolViewWrapper
        w = TryCast(obj, ToolViewWrapper)
        If w IsNot Nothing Then
            Return w.ID = ID
        Else
            ' Objects that are not wrappers fall back to Object's reference equality.
            Return MyBase.Equals(obj)
        End If
    End Function
    Private _MyTool As ToolBase
    Public ReadOnly Property Tool() As ToolBase
        Get
            Return _MyTool
        End Get
    End Property
    Public Sub New(fromTool As ToolBase, parentCollection As ToolCollection)
        _MyTool = fromTool
        _MyCollection = parentCollection
    End Sub
    Public ReadOnly Property Order As Integer
        Get
            ' The count includes this wrapper, so Order is one-based. For the list [pinned A,
            ' unpinned B, unpinned C], C's Order is 2. If this wrapper is not in ToolList, the
            ' count covers the whole list.
            Dim i As Integer = 0
            For Each t In MyCollection.ToolList
                If t.IsPinned = IsPinned Then
                    i += 1
                End If
                If t.Equals(Me) Then
                    Exit For
                End If
            Next
            Return i
        End Get
    End Property
    Public ReadOnly Property Page() As Integer
        Get
            ' Pages are zero-based. With MaxToolsPerPage 2, Orders 1 to 4 give pages 0, 0, 1,
            ' 1.
            Return CInt(Math.Floor((Me.Order - 1) / MyCollection.MaxToolsPerPage))
        End Get
    End Property
    ''' <summary>
    ''' Only unpinned tools are searched, so a pinned wrapper is never bottom.
    ''' </summary>
    Public ReadOnly Property IsBottom As Boolean
        Get
            ' False when no unpinned tool is on this page.
            Return Me.Equals(MyCollection.ToolList.Where(Function(t) Not t.IsPinned AndAlso t.Page = Page).LastOrDefault())
        End Get
    End Property
    Private _MyCollection As ToolCollection
    Public ReadOnly Property MyCollection() As ToolCollection
        Get
            Return _MyCollection
        End Get
    End Property
    Private _IsPinned As Boolean = False
    Public Property IsPinned() As Boolean
        Get
            Return _IsPinned
        End Get
        Set(value As Boolean)
            ' Notices go out only on a real change. Page, Order and IsBottom all depend on the
            ' pinned state, so bound views must re-read them.
            If Not value = _IsPinned Then
                _IsPinned = value
                Me.RaisePropertyChanged("IsPinned")
                Me.RaisePropertyChanged("Page")
                Me.RaisePropertyChanged("Order")
                Me.RaisePropertyChanged("IsBottom")
            End If
        End Set
    End Property
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
    Private _ShowThisCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf ShowThisExecute, AddressOf ShowThisCanExecute)
    Public ReadOnly Property ShowThisCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return _ShowThisCommand
        End Get
    End Property
    Private Sub ShowThisExecute()
        MyCollection.CurrentPage = Page
    End Sub
    Private Function ShowThisCanExecute() As Boolean
        ' Disabled while the collection already shows this tool's page.
        Return Not MyCollection.CurrentPage = Page
    End Function
    Private _CloseThisCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf CloseThisExecute, AddressOf CloseThisCanExecute)
    Public ReadOnly Property CloseThisCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return _CloseThisCommand
        End Get
    End Property
    Private Sub CloseThisExecute()
        ' Removal goes through the owning collection that was passed in at construction.
        MyCollection.Remove(Me)
    End Sub
    Private Function CloseThisCanExecute() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Starts at 100 until a view assigns it. Every set raises a notice, even when the value is
    ''' unchanged.
    ''' </summary>
    Private _CurrentHeight As Double = 100
    Public Property CurrentHeight As Double
        Get
            Return _CurrentHeight
        End Get
        Set(value As Double)
            _CurrentHeight = value
            Me.RaisePropertyChanged("CurrentHeight")
        End Set
    End Property
End Class
