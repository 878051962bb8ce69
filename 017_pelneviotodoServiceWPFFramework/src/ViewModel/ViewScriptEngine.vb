' View model for running an ad-hoc script typed by the user and showing its result or error. The
' Input text is inserted into a wrapper template and run on the client environment's script
' engine, with this view model as context. The returned value goes to Output, and any exception
' text goes to Info. A lazily created singleton serves a fixed-width view.
Imports System.ComponentModel
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel
Imports JSUserEngine.Scripting

Namespace ViewModel
Public Class ViewScriptEngine
    Inherits ConfirmableViewModelBase(Of IUniqueModel)

    Shared _Singleton As ViewScriptEngine
    Public Shared ReadOnly Property Singleton As ViewScriptEngine
        Get
            ' Created once, on first access, against the current workspace context; later reads
            ' return the same instance with width 900.
            If _Singleton Is Nothing Then
                _Singleton = New ViewScriptEngine(WPFServiceLocator.ViewWorkspace.WorkspaceContext, New Descriptor)
                _Singleton.DesiredWidth = 900
            End If

            Return _Singleton
        End Get
    End Property

    Private _Input As String
    ''' <summary>
    ''' Input, Output and Info raise no change notification when set; RaiseChanged notifies Output
    ''' and Info after each run.
    ''' </summary>
    Public Property Input As String
        Get
            Return _Input
        End Get
        Set(value As String)
            _Input = value
        End Set
    End Property

    Private _Output As String
    Public Property Output As String
        Get
            Return _Output
        End Get
        Set(value As String)
            _Output = value
        End Set
    End Property

    Private _Info As String
    Public Property Info As String
        Get
            Return _Info
        End Get
        Set(value As String)
            _Info = value
        End Set
    End Property

    Private _ExecuteScriptCommand As New RelayCommand(AddressOf _ExecuteScript, False)
    Public ReadOnly Property ExecuteScriptCommand As RelayCommand
        Get
            Return _ExecuteScriptCommand
        End Get
    End Property
    Private _MainFunctionName As String

    Private _Counter As Integer = 0

    ''' <summary>
    ''' Each call increments the counter so the generated function name is unique, e.g. "mainAsync1"
    ''' then "mainAsync2". This keeps repeated definitions in the same engine apart.
    ''' </summary>
    Private Function GetAsyncScript() As String
        _Counter += 1
        _MainFunctionName = "mainAsync" & _Counter.ToString

        Return $"async function {_MainFunctionName}() {{ {Input}  }}"
    End Function

    Private Sub RaiseChanged()
        RaisePropertyChanged("Output")
        RaisePropertyChanged("Info")
    End Sub

    ''' <summary>
    ''' Async Sub so the command can invoke it directly. Every exception is caught here, so a
    ''' failure keeps the previous Output and shows the error text in Info. Clearing Info at the
    ''' start only becomes visible after RaiseChanged at the end.
    ''' </summary>
    Private Async Sub _ExecuteScript()
        Info = ""
        Try
            ' Input is passed as the format argument, so braces typed in the script do not disturb
            ' String.Format.
            Dim tmp As String = String.Format(UserEngine.InstantScriptWrapper, Input)
            Dim result = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.RunAsync(Me, tmp)

            Output = result.ToString
        Catch ex As Exception
            Info = ex.ToString
        End Try
        RaiseChanged()
    End Sub

    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(Nothing, WPFServiceLocator.ViewWorkspace.WorkspaceContext, desc)
    End Sub

    Public Sub New(displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(Nothing, displayContext, desc)
    End Sub

    Public Property AsyncFunctionName As String
    Public Property AsyncFunctionParams As String

    <Xml.Serialization.XmlType("ScriptTester")>
    Public Class Descriptor
        Inherits ViewModelDescriptorBase(Of ViewScriptEngine)


    End Class
End Class
End Namespace
