' A file-tree control that forwards its LocalPath and Provider dependency properties into a
' per-instance FileExplorerControlElements object. When either value changes, that object asks the
' provider to initialize asynchronously. A continuation then builds a FileBrowserView over a
' UriTree from the captured provider and path, and does so only if no newer request has replaced
' it. A lock shares the pending state between the setters and that continuation. Inheritable
' attached properties carry file and folder templates down the element tree, and GetFileDrops
' pulls dropped file paths out of drag data.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Windows
Imports GalaSoft.MvvmLight
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.Common.WPFControls.FileExplorer

''' <summary>
''' Interaktionslogik für FileExplorerControl.xaml
''' </summary>
Public Class FileExplorerControl

    ''' <summary>
    ''' One logger serves all instances and the shared callbacks.
    ''' </summary>
    Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Shared ReadOnly LocalPathProperty =
        DependencyProperty.Register("LocalPath", GetType(String), GetType(FileExplorerControl),
                                    New PropertyMetadata(AddressOf OnLocalPathRecieved))
    Public Property LocalPath As String
        Get
            Return GetValue(LocalPathProperty)
        End Get
        Set(value As String)
            SetValue(LocalPathProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs on every LocalPath change and passes the new value straight to Elements. Any exception
    ''' is logged and swallowed, so a bad value never propagates out of the property system.
    ''' </summary>
    Private Shared Sub OnLocalPathRecieved(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            CType(d, FileExplorerControl).Elements.LocalPath = e.NewValue
        Catch ex As Exception
            log.Error(ex, "Could not apply LocalPath to the file explorer.")
        End Try
    End Sub

    Public Shared ReadOnly ProviderProperty =
        DependencyProperty.Register("Provider", GetType(IUriProvider), GetType(FileExplorerControl),
                                    New PropertyMetadata(AddressOf OnProviderRecieved))
    Public Property Provider As IUriProvider
        Get
            Return GetValue(ProviderProperty)
        End Get
        Set(value As IUriProvider)
            SetValue(ProviderProperty, value)
        End Set
    End Property

    Private Shared Sub OnProviderRecieved(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Assigning Nothing here also reaches TryMakeBrowser, which then drops any pending
            ' initialization without starting a new one.
            CType(d, FileExplorerControl).Elements.Provider = e.NewValue
        Catch ex As Exception
            log.Error(ex, "Could not apply Provider to the file explorer.")
        End Try
    End Sub

    ''' <summary>
    ''' The Inherits flag makes a template set on an ancestor visible to every descendant, so it can
    ''' be set once on the control and read in nested items through GetFileTemplate.
    ''' </summary>
    Public Shared ReadOnly FileTemplateProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("FileTemplate", GetType(DataTemplate), GetType(FileExplorerControl),
                                             New FrameworkPropertyMetadata(Nothing,
                                                                           FrameworkPropertyMetadataOptions.Inherits))

    ''' <summary>
    ''' Throws ArgumentNullException for a Nothing element instead of failing later with a null
    ''' reference.
    ''' </summary>
    Public Shared Function GetFileTemplate(element As DependencyObject) As DataTemplate
        If element Is Nothing Then

            Throw New ArgumentNullException("element")

        End If
        Return CType(element.GetValue(FileTemplateProperty), DataTemplate)
    End Function

    Public Shared Sub SetFileTemplate(element As DependencyObject, value As DataTemplate)
        If element Is Nothing Then

            Throw New ArgumentNullException("element")

        End If
        element.SetValue(FileTemplateProperty, value)
    End Sub


    Public Shared ReadOnly FolderTemplateProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("FolderTemplate", GetType(DataTemplate), GetType(FileExplorerControl),
                                             New FrameworkPropertyMetadata(Nothing,
                                                                           FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetFolderTemplate(element As DependencyObject) As DataTemplate
        If element Is Nothing Then

            Throw New ArgumentNullException("element")

        End If
        Return CType(element.GetValue(FolderTemplateProperty), DataTemplate)
    End Function

    Public Shared Sub SetFolderTemplate(element As DependencyObject, value As DataTemplate)
        If element Is Nothing Then

            Throw New ArgumentNullException("element")

        End If
        element.SetValue(FolderTemplateProperty, value)
    End Sub


    ''' <summary>
    ''' Unlike the two template properties, this metadata has no Inherits flag, so the style applies
    ''' only to the element it is set on.
    ''' </summary>
    Public Shared ReadOnly FileIconStyleProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("FileIconStyle", GetType(Style), GetType(FileExplorerControl),
                                             New PropertyMetadata(Nothing))

    Public Shared Function GetFileIconStyle(element As DependencyObject) As Style
        If element Is Nothing Then

            Throw New ArgumentNullException("element")

        End If

        Return CType(element.GetValue(FileIconStyleProperty), Style)
    End Function

    Public Shared Sub SetFileIconStyle(element As DependencyObject, value As Style)
        If element Is Nothing Then

            Throw New ArgumentNullException("element")

        End If

        element.SetValue(FileIconStyleProperty, value)
    End Sub

    ''' <summary>
    ''' Per-instance state behind the control; the TreeView binds to
    ''' Elements.View.RootNode.ChildView, the sorted children of the root folder.
    ''' </summary>
    Public ReadOnly Property Elements As New FileExplorerControlElements

    ''' <summary>
    ''' Returns the dropped paths only when the drag data is an IDataObject holding FileDrop, which
    ''' is a String array of paths. Otherwise it returns Nothing rather than an empty list, so
    ''' callers must test for Nothing.
    ''' </summary>
    Public Shared Function GetFileDrops(dropInfo As IDropInfo) As List(Of String)
        Dim dataObj = TryCast(dropInfo.Data, IDataObject)
        If dataObj IsNot Nothing AndAlso dataObj.GetDataPresent(DataFormats.FileDrop) Then
            Return CType(dataObj.GetData(DataFormats.FileDrop), String()).ToList()
        Else
            Return Nothing
        End If
    End Function

    Public Class FileExplorerControlElements
        Inherits ObservableObject

        Public Sub New()

        End Sub

        Public ReadOnly Property View As FileBrowserView

        ''' <summary>
        ''' Guards the pending fields and View, which are touched both by the property setters and
        ''' by the task continuation, possibly on another thread.
        ''' </summary>
        Private ReadOnly _BuildLock As New Object
        ''' <summary>
        ''' Marks the most recent initialization; a completion whose task is not this one is stale
        ''' and is ignored.
        ''' </summary>
        Private _PendingInit As System.Threading.Tasks.Task
        Private _PendingProvider As IUriProvider
        Private _PendingPath As String

        ''' <summary>
        ''' Starts as "" so the emptiness check in TryMakeBrowser fails until a path arrives. In VB
        ''' string comparison, Nothing also equals "", so both count as no path.
        ''' </summary>
        Private _LocalPath As String = ""
        Public Property LocalPath As String
            Get
                Return _LocalPath
            End Get
            Set(value As String)
                ' Set from ObservableObject returns True and raises PropertyChanged only when the
                ' value really changed, so assigning the same path again does not restart
                ' initialization.
                If [Set](Function() LocalPath, _LocalPath, value) Then

                    TryMakeBrowser()

                End If
            End Set
        End Property

        Private _Provider As IUriProvider
        Public Property Provider As IUriProvider
            Get
                Return _Provider
            End Get
            Set(value As IUriProvider)
                If [Set](Function() Provider, _Provider, value) Then

                    TryMakeBrowser()

                End If
            End Set
        End Property

        ''' <summary>
        ''' Clears _PendingInit first, so any earlier continuation becomes stale even if no new
        ''' build starts. Provider and path are captured together for this request. For example, if
        ''' the path is set, then the provider, then a new path, two initializations start, and only
        ''' the second one's completion builds a view.
        ''' </summary>
        Private Sub TryMakeBrowser()
            SyncLock _BuildLock
                _PendingInit = Nothing
                If _Provider IsNot Nothing AndAlso _LocalPath <> "" Then
                    _PendingProvider = _Provider
                    _PendingPath = _LocalPath
                    _PendingInit = _Provider.InitAsync()
                    ' The continuation runs however the task ends; OnProviderInitialized sorts out
                    ' fault, cancellation and staleness.
                    _PendingInit.ContinueWith(AddressOf OnProviderInitialized)
                End If
            End SyncLock
        End Sub

        Private Sub OnProviderInitialized(obj As System.Threading.Tasks.Task)
            ' Uses the path and provider captured when initialization was requested, and only
            ' for the latest request. New Uri needs an absolute path or URI and throws on a relative one.
            ' Raising View's change lets the TreeView binding pick up the new tree.
            SyncLock _BuildLock
                ' The reference comparison against the latest task drops results from superseded
                ' requests, so an older provider can never overwrite a newer view.
                If obj IsNot _PendingInit Then Return
                ' On fault or cancellation the error is logged and View keeps its previous tree.
                If obj.IsFaulted OrElse obj.IsCanceled Then
                    log.Error(obj.Exception, "File explorer provider initialization did not complete.")
                    Return
                End If
                Try
                    [Set](Function() View, _View, New FileBrowserView(New UriTree(New Uri(_PendingPath), _PendingProvider)))
                Catch ex As Exception
                    ' Any exception while building the tree, such as from the Uri constructor, is
                    ' logged and leaves View unchanged.
                    log.Error(ex, "Could not build the file explorer tree.")
                End Try
            End SyncLock
        End Sub

    End Class

End Class
