' Bindable application information: update and configuration texts, a window title kept in step
' with the definition name, a service status fetched on demand, and assembly details. Each setter
' goes through MvvmLight's Set, which stores the value and raises PropertyChanged only when the
' value differs. ServiceStatus and AppAssembly are built on first read and cached.
' LoadedAssemblies instead rebuilds its list on every read.
Imports System.Threading.Tasks
Imports GalaSoft
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WebClient

Public Class TodoAppInfos
    Inherits ObservableObject

    Private Const AppName = "todo.service client"

    Private _UpdateInfo As String

    Public Property UpdateInfo As String
        Set(value As String)
            ' The lambda lets Set find the property name for the notification; Set skips it when
            ' the new text equals the old.
            [Set](Of String)(Function() UpdateInfo, _UpdateInfo, value)
        End Set
        Get
            Return _UpdateInfo
        End Get
    End Property

    Public Shared ReadOnly Property FullAccessPoint As String
        Get
            Return "todo-service"
        End Get
    End Property

    Private _ConfigurationInfo As String

    Public Property ConfigurationInfo As String
        Set(value As String)
            [Set](Of String)(Function() ConfigurationInfo, _ConfigurationInfo, value)
        End Set
        Get
            Return _ConfigurationInfo
        End Get
    End Property

    Private _DefinitionName As String

    Public Property DefinitionName As String
        Set(value As String)
            [Set](Of String)(Function() DefinitionName, _DefinitionName, value)
            WindowTitle = String.Format("{0} - {1}", AppName, value)
        End Set
        Get
            Return _DefinitionName
        End Get
    End Property

    ''' <summary>
    ''' Shows the bare application name until a DefinitionName is assigned.
    ''' </summary>
    Private _WindowTitle As String = AppName

    Public Property WindowTitle As String
        Set(value As String)
            [Set](Of String)(Function() WindowTitle, _WindowTitle, value)
        End Set
        Get
            Return _WindowTitle
        End Get
    End Property

    Private _ConfigurationInfoDetail As String

    Public Property ConfigurationInfoDetail As String
        Set(value As String)
            [Set](Of String)(Function() ConfigurationInfoDetail, _ConfigurationInfoDetail, value)
        End Set
        Get
            Return _ConfigurationInfoDetail
        End Get
    End Property

    Private _ServiceStatus As NewAsyncValueBase(Of WebClient.TodoConnectClient.ServiceStatus)

    Public ReadOnly Property ServiceStatus As NewAsyncValueBase(Of WebClient.TodoConnectClient.ServiceStatus)
        Get
            ' Built on first read and reused afterwards. The wrapper receives the _GetStatusLazy
            ' delegate rather than a started task, so creating it does not itself call the
            ' service.
            If _ServiceStatus Is Nothing Then
                _ServiceStatus = New NewAsyncValueBase(Of WebClient.TodoConnectClient.ServiceStatus)(AddressOf _GetStatusLazy)
            End If
            Return _ServiceStatus
        End Get
    End Property

    Private Function _GetStatusLazy() As Task(Of WebClient.TodoConnectClient.ServiceStatus)
        Return TodoServiceLocator.GetService(Of TodoConnectClient).GetServiceStatus
    End Function

    Private _AppAssembly As AssemblyInfo

    Public ReadOnly Property AppAssembly As AssemblyInfo
        Get
            If _AppAssembly Is Nothing Then
                ' Describes the process's entry assembly and is cached after the first read.
                _AppAssembly = New AssemblyInfo(System.Reflection.Assembly.GetEntryAssembly())
            End If
            Return _AppAssembly
        End Get
    End Property

    Private _LoadedAssemblies As List(Of AssemblyInfo)

    Public ReadOnly Property LoadedAssemblies As IEnumerable(Of AssemblyInfo)
        Get
            ' A fresh list is made on each read, so callers get a snapshot of the assemblies
            ' loaded at that moment, and the field holds only the latest one.
            _LoadedAssemblies = New List(Of AssemblyInfo)
            For Each a In System.AppDomain.CurrentDomain.GetAssemblies
                _LoadedAssemblies.Add(New AssemblyInfo(a))
            Next
            Return _LoadedAssemblies
        End Get
    End Property


End Class
