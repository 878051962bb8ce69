' Sets up the desktop client's services at startup. Initialize first registers a disk-backed
' offline cache, so the cache exists in every mode. It then shows the developer login dialog when
' the Shift key state matches the debug setting. Only after that dialog closes does it read
' LoginMode, because the dialog decides which main view model gets registered. Restart hands
' relaunching to Squirrel's update manager, and Info exposes metadata of this assembly.
Imports System.Threading.Tasks
Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.WPFFramework
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Interfaces
Imports Squirrel

Public Class Application
    Inherits FrameworkApplication
    Friend IsInUpdateMode As Boolean = False
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
    Private Shared _CleaningUp As Boolean = False

    ''' <summary>
    ''' Compares the key state with the setting rather than testing for a pressed key. With
    ''' HoldShiftForDevMode True, dev mode is requested only while Left Shift is held. With False,
    ''' it is requested only when Shift is not held.
    ''' </summary>
    Private Function WantsToEnterDevMode() As Boolean
        Return Input.Keyboard.IsKeyDown(Input.Key.LeftShift) = DebugSettings.HoldShiftForDevMode
    End Function

    Protected Overrides Function Initialize(sender As Object, e As StartupEventArgs) As Boolean
        ' Registers a factory, not an instance: the cache is built from LocalCachePath and a
        ' 60-minute TimeSpan when the locator calls the lambda.
        WPFServiceLocator.Register(Of IOfflineCache(Of String))(Function() New DoubleLayeredCache(WPFServiceLocator.LocalCachePath, TimeSpan.FromMinutes(60)))
        log.Debug("DiskCache is enabled")

        If WantsToEnterDevMode() Then
            '
            ' Holding SHIFT forces the developer login
            '
            Dim dv As New DeveloperLoginView

            If Not dv.ShowDialog() Then
                '
                ' We will get here if the developer login was canceled.
                '
                Application.Current.Shutdown()
            End If
        End If
        ' AsUser turns dev mode on but keeps the customer view model. Only Backend gets
        ' DevViewModel. Any other mode registers no main view model here.
        Select Case ViewDevAuthorization.Instance.LoginMode
            Case ViewDevAuthorization.DevLoginMode.Normal
                log.Info("Registering Normal ViewModel")
                WPFServiceLocator.DevModeOff()
                WPFServiceLocator.Register(Of MainViewModelBase)(Function() New CustomerViewModel)

            Case ViewDevAuthorization.DevLoginMode.AsUser
                log.Info("Registering Normal ViewModel as Developer")
                WPFServiceLocator.DevModeOn()
                WPFServiceLocator.Register(Of MainViewModelBase)(Function() New CustomerViewModel)

            Case ViewDevAuthorization.DevLoginMode.Backend
                log.Info("Registering Development ViewModel")
                WPFServiceLocator.DevModeOn()
                WPFServiceLocator.Register(Of MainViewModelBase)(Function() New DevViewModel)

        End Select

        ' Returns True in every case, including after a cancelled developer login has requested
        ' shutdown.
        Return True
    End Function

    Public Overrides Sub OnApplicationReady()

        MyBase.OnApplicationReady()
    End Sub


    Protected Overrides Function Restart() As Task(Of Process)
        ' Squirrel returns a task that relaunches the application once this process has exited.
        Return UpdateManager.RestartAppWhenExited()
    End Function

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo on every read, taken from the executing assembly, which is
            ' this one.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
