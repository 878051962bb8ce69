' Keeps the set of active column filters and refreshes the grid's filter whenever that set or the
' on/off switch changes. Filters are keyed by their ID: SetFilter stores a filter that has an
' effective expression and removes one that is ignored, then calls RefreshHandler. RefreshHandler
' asks Handler.FilterHandler to refresh and then raises a change of FilterStatus. While any
' UpdateDelayer from DelayUpdates is still undisposed, refreshes are skipped. Disposing the last
' delayer performs a single refresh, so a batch of changes costs one refresh.
Imports System.Threading
Imports GalaSoft.MvvmLight
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters.Wrappers

Namespace ViewModel.AutoFilters
Public Class AutoFilter
    Inherits ObservableObject

    Private _ActiveFilters As Dictionary(Of String, FilterViewBase)
    ''' <summary>
    ''' Created lazily on first read, so the property never returns Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveFilters As Dictionary(Of String, FilterViewBase)
        Get
            If _ActiveFilters Is Nothing Then
                _ActiveFilters = New Dictionary(Of String, FilterViewBase)
            End If
            Return _ActiveFilters
        End Get
    End Property

    Public ReadOnly Property FilterStatus As String
        Get
            If Not IsActive Then Return "Filter inaktiv"
            ' Static filters are counted but cannot make the status active on their own: one
            ' static filter gives "Kein Filter gesetzt", and a static filter plus one user filter
            ' gives "2 Filter aktiv".
            If ActiveFilters.Values.Any(Function(f) Not f.IsIgnored AndAlso Not f.IsStatic) Then
                Return ActiveFilters.Values.Where(Function(f) Not f.IsIgnored).Count & " Filter aktiv"
            Else
                Return "Kein Filter gesetzt"
            End If
        End Get
    End Property

    Private Sub UpdateFilterStatus()
        RaisePropertyChanged(Function() FilterStatus)
    End Sub

    ''' <summary>
    ''' Raises the owner's delay counter once on construction and lowers it once on the first
    ''' Dispose; disposedValue stops a second Dispose from lowering it again.
    ''' </summary>
    Public Class UpdateDelayer
        Implements IDisposable
        Public Sub New(Manager As AutoFilter)
            _Manager = Manager
            _Manager.UpdatesAreDelayed = True
        End Sub

        Private _Manager As AutoFilter

        Private disposedValue As Boolean ' To detect redundant calls


        ' This code added to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                _Manager.UpdatesAreDelayed = False
                _Manager = Nothing
            End If
            Me.disposedValue = True
        End Sub
    End Class

    Public Sub ClearAll()
        Using DelayUpdates()
            ' The ToArray snapshot is needed because each Clear resets the filter's Expression,
            ' which reports back through SetFilter and can remove the entry while the loop runs.
            For Each f In ActiveFilters.Values.ToArray
                If f.IsStatic Then Continue For
                f.Clear()
            Next
        End Using
    End Sub

    Public Handler As IDataGridPropertyProvider
    Public Sub New(handler As IDataGridPropertyProvider)
        Me.Handler = handler
    End Sub

    Public Sub SetFilter(path As String, expression As String, Optional isStatic As Boolean = False)
        SetFilter(New CustomFilter(Handler, PathInfo.GetPathInfo(path), expression) With {.IsStatic = isStatic})
    End Sub
    ''' <summary>
    ''' Removing a key that is not present does nothing, and storing by ID replaces an earlier entry
    ''' for the same filter.
    ''' </summary>
    Public Sub SetFilter(filter As FilterViewBase)
        If filter.IsIgnored Then
            ActiveFilters.Remove(filter.ID)
        Else
            ActiveFilters(filter.ID) = filter
        End If

        RefreshHandler()
    End Sub

    Private _IsActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            ' [Set] returns True only when the value really changed, so setting the same value
            ' again causes no refresh.
            If [Set](Function() IsActive, _IsActive, value) Then
                RefreshHandler()
            End If
        End Set
    End Property

    Public Function DelayUpdates() As UpdateDelayer
        Return New UpdateDelayer(Me)
    End Function

    Private _DelayUpdates As Integer = 0
    Private Property UpdatesAreDelayed As Boolean
        Get
            Return _DelayUpdates > 0
        End Get
        Set(value As Boolean)
            ' Counts nested delayers, so delays may overlap: two open delayers give 2, and the
            ' refresh happens only when both are disposed.
            If value Then
                Interlocked.Increment(_DelayUpdates)
            Else
                Interlocked.Decrement(_DelayUpdates)
            End If
            If _DelayUpdates = 0 Then
                RefreshHandler()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Async Sub, so callers continue without waiting. FilterStatus is raised after the refresh
    ''' finishes, or at once if there is no handler or updates are delayed.
    ''' </summary>
    Private Async Sub RefreshHandler()
        If Handler IsNot Nothing AndAlso Not UpdatesAreDelayed Then
            Await Handler.FilterHandler.RefreshAsync(Nothing)
        End If
        UpdateFilterStatus()
    End Sub

End Class
End Namespace
