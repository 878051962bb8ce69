Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf

''' <summary>
''' Base class of container (tab) view models
''' </summary>
Public MustInherit Class ContainerBase(Of T)
    Inherits ObservableObject

    ''' <summary>
    ''' The model is fixed at construction and has no setter, so a different model needs a new view
    ''' model.
    ''' </summary>
    Sub New(model As T)
        _Model = model
    End Sub

    Private _Model As T
    ReadOnly Property Model As T
        Get
            Return _Model
        End Get
    End Property

    Friend MustOverride Function _GetTitle() As String
    ReadOnly Property Title As String
        Get
            Return _GetTitle()
        End Get
    End Property

    Friend MustOverride Function _GetIconName() As String
    ReadOnly Property IconName As String
        Get
            Return _GetIconName()
        End Get
    End Property

    Private _Host As Toolbar
    ''' <summary>
    ''' The host <see cref="ToolBar"/>. All screen property changes will be carried to
    ''' the host sceen
    ''' </summary>
    Property Host As Toolbar
        Get
            Return _Host
        End Get
        Set(value As Toolbar)
            _Host = value
        End Set
    End Property

    ''' <summary>
    ''' Built once per instance. _CanClose is its CanExecute, and the CommandWpf RelayCommand
    ''' re-queries it through the WPF CommandManager.
    ''' </summary>
    Private _CloseCommand As New RelayCommand(AddressOf _Close, AddressOf _CanClose)
    Public ReadOnly Property CloseCommand As RelayCommand
        Get
            Return _CloseCommand
        End Get
    End Property

    Friend MustOverride Function _CanClose() As Boolean
    Friend MustOverride Sub _Close()


    ''' <summary>
    ''' Starts True, so a new tab counts as selected until it is told otherwise.
    ''' </summary>
    Private _IsSelected As Boolean = True
    Property IsSelected As Boolean
        Get
            Return _GetSelected()
        End Get
        Set(value As Boolean)
            ' The override runs before listeners are notified. Notification is raised on every
            ' set, even when the value is unchanged.
            _SetSelected(value)
            RaisePropertyChanged(Function() IsSelected)
        End Set
    End Property

    ''' <summary>
    ''' Set the selection status of the view model. The default behaviour keeps the 
    ''' seelction status
    ''' </summary>
    Protected Overridable Sub _SetSelected(value As Boolean)
        _IsSelected = value
    End Sub

    ''' <summary>
    ''' Returns the selection status. Deafult sland true
    ''' </summary>
    Protected Overridable Function _GetSelected() As Boolean
        Return _IsSelected
    End Function

End Class
