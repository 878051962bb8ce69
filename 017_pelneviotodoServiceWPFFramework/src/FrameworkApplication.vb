' Base WPF application for the framework. The constructor switches to explicit shutdown.
' RunApplication stores the settings and starts the dispatcher. OnStartup fixes the culture before
' it raises Startup. The Startup handler then checks licenses, sets tooltip defaults, merges the
' resource dictionaries, calls the derived Initialize and, when that succeeds, shows the main
' window. ShowMainWindow attaches the dispatcher exception handler, which routes errors to the
' ErrorHandlingService. Handle, this class's IExceptionHandler implementation, logs the error and
' lets the user decide.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports pelnevio.Common
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.ErrorHandlingService
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports Xceed.Wpf.Toolkit
Imports System.Configuration

''' <summary>
''' Base Class to access common Framework Functions
''' </summary>
''' <remarks></remarks>
Public MustInherit Class FrameworkApplication
    Inherits System.Windows.Application
    Implements IAddResource
    Implements ErrorHandlingService.IExceptionHandler

    ''' <summary>
    ''' Cached by GetApplicationInstance. This field is separate from Application.Current.
    ''' </summary>
    Private Shared _RunningApplication As FrameworkApplication

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Protected Overrides Sub OnStartup(e As StartupEventArgs)

        ' Threads created later default to German culture with a day.month.four-digit-year short
        ' date.
        Dim ci As New CultureInfo("de-de")
        ci.DateTimeFormat.ShortDatePattern = "dd.MM.yyyy"
        CultureInfo.DefaultThreadCurrentCulture = ci
        CultureInfo.DefaultThreadCurrentUICulture = ci

        ' WPF elements ignore the thread culture unless their Language is set. This override makes
        ' bindings format with the culture above. It runs here, before any window exists, so every
        ' element picks it up.
        FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))

        InternalDBDocument.TypeAssemblies.Add(GetType(Definition.DefinitionBase).Assembly)

        ' The base call raises the Startup event, so FrameworkApplication_Startup runs only after
        ' the culture and type assembly are set.
        MyBase.OnStartup(e)
    End Sub

    ''' <summary>
    ''' Only the first call creates T. Later calls return the cached instance cast to T, and that
    ''' cast throws if an earlier call created a different subclass.
    ''' </summary>
    Public Shared Function GetApplicationInstance(Of T As {New, FrameworkApplication})() As T
        If _RunningApplication Is Nothing Then _RunningApplication = New T()
        Return CType(_RunningApplication, T)
    End Function

    Public ReadOnly Property WPFMainWindow As WPFMainWindow
        Get
            Return TryCast(MainWindow, WPFMainWindow)
        End Get
    End Property

    Public Shared ReadOnly Property ApplicationFullName As String
        Get
            Return "todo.service.desktop"
        End Get
    End Property

    ''' <summary>
    ''' Casts the running Application. The cast throws InvalidCastException when the running
    ''' application is not a FrameworkApplication.
    ''' </summary>
    Public Shared Shadows ReadOnly Property Current As FrameworkApplication
        Get
            Return DirectCast(Application.Current, FrameworkApplication)
        End Get
    End Property

    Protected Sub AddDictionary(dict As ResourceDictionary)
        Resources.MergedDictionaries.Add(dict)
    End Sub

    Protected Sub AddResourceDictionaryFromFile(filePath As String)
        Dim d As New ResourceDictionary()
        ' filePath must be absolute. A relative path makes the Uri constructor throw.
        d.Source = New Uri(filePath, UriKind.Absolute)
        Resources.MergedDictionaries.Add(d)
    End Sub

    Protected Sub AddDictionary(uri As Uri)
        ' LoadComponent needs a relative component URI to compiled XAML whose root is a
        ' ResourceDictionary, or the DirectCast fails.
        Resources.MergedDictionaries.Add(DirectCast(LoadComponent(uri), ResourceDictionary))
    End Sub

    Private Sub AddResource(uri As Uri) Implements IAddResource.AddResource
        AddDictionary(uri)
    End Sub

    ''' <summary>
    ''' Add Dictionary relative to the entry Assembly
    ''' </summary>
    ''' <param name="relativeDictionaryPath">Path</param>
    ''' <remarks></remarks>
    Protected Sub AddDictionaryRelative(relativeDictionaryPath As String)
        ' For example, an assembly named App with the path "Views/X.xaml" gives
        ' "/App;component/Views/X.xaml".
        AddDictionary(New Uri($"/{TodoServiceLocator.ApplicationAssembly.GetName.Name};component/{relativeDictionaryPath}", UriKind.Relative))
    End Sub


    Private Sub AddFrameWorkDictionary(sFileName As String)
        ' For example, "CommonResources" loads
        ' "/dalviRex;component/Dictionaries/CommonResources.xaml".
        AddDictionary(New Uri($"/dalviRex;component/Dictionaries/{sFileName}.xaml", UriKind.Relative))
    End Sub

    Private _Magnifier As Magnifier

    Private ReadOnly Property Magnifier() As Magnifier
        Get
            If _Magnifier Is Nothing Then
                _Magnifier = New Magnifier With {
                    .Radius = 80,
                    .ZoomFactor = 0.5,
                    .FrameType = FrameType.Circular
                }
            End If
            Return _Magnifier
        End Get
    End Property

    ''' <summary>
    ''' DO NOT USE, will not Init correctly
    ''' </summary>
    Public Shadows Sub Run()
        ' Shadows hides the base Run only when the call goes through a FrameworkApplication
        ' reference. Throwing here forces callers onto RunApplication, which stores settings
        ' first.
        Throw New FrameworkException("Call RunApplication with parameters")
    End Sub

    Public ReadOnly Property FirstRun() As Boolean

    ''' <summary>
    ''' This overload leaves _AppSettings as it was. Call SetSettings beforehand when settings are
    ''' needed.
    ''' </summary>
    Public Sub RunApplication(customWindow As Window)
        MyBase.Run(customWindow)
    End Sub

    ''' <summary>
    ''' Friend and Shared, so other code in this assembly can read the settings that RunApplication
    ''' or SetSettings stored.
    ''' </summary>
    Friend Shared _AppSettings As System.Configuration.ApplicationSettingsBase
    Public Sub RunApplication(appSettings As System.Configuration.ApplicationSettingsBase)
        _AppSettings = appSettings
        MyBase.Run()
    End Sub
    Public Sub SetSettings(appSettings As System.Configuration.ApplicationSettingsBase)
        _AppSettings = appSettings
    End Sub

    Private Sub FrameworkApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        log.Info("Booting todo Service Framework - {0} {1}", Function() New Object() {DateTime.Now.ToShortDateString(), DateTime.Now.ToLongTimeString()})

        log.Info("Registering licensed Components", Nothing)
        ' A license failure throws out of the Startup handler, so boot stops before any dictionary
        ' is loaded or the window is shown.
        If Not Licenser.Init() Then
            Throw New FrameworkException("Could not apply 3rd Party Licenses")
        End If

        ' Tooltips stay open for Integer.MaxValue milliseconds, in effect until the mouse leaves,
        ' and appear after 400 ms.
        ToolTipService.ShowDurationProperty.OverrideMetadata(GetType(DependencyObject), New FrameworkPropertyMetadata(Integer.MaxValue))

        ToolTipService.InitialShowDelayProperty.OverrideMetadata(GetType(DependencyObject), New FrameworkPropertyMetadata(400))

        ' Order matters. Resource lookup prefers the dictionary merged last, so the framework
        ' dictionaries below override keys from ExportResources.
        Resources.MergedDictionaries.Add(ExportResources.Instance)

        Dim lFrameWorkDictionaries As String() =
 {
            "CommonResources",
            "CustomStyles",
            "DataTemplates",
            "DialogTemplates",
            "PaneTemplates",
            "ViewModelTemplates"
        }

        For Each sDict As String In lFrameWorkDictionaries
            AddFrameWorkDictionary(sDict)
        Next

        ' Initialize is the derived hook. If it returns False, no window is shown, and under
        ' explicit shutdown the process keeps running until Shutdown is called.
        If Initialize(sender, e) Then
            ShowMainWindow()
        End If
    End Sub

    Public Sub ShowMainWindow()
        ' Only the first call builds the window and hooks the exception handler. Later calls just
        ' show the existing window again.
        If MainWindow Is Nothing Then
            ' Dispatcher exceptions raised before this point do not pass through
            ' UnhandledExceptionHandler.
            AddHandler Application.Current.DispatcherUnhandledException, New Windows.Threading.DispatcherUnhandledExceptionEventHandler(AddressOf UnhandledExceptionHandler)

            ' apply style at beginning to keep shut-down time low
            ' and after update to avoid crashed updater
            log.Info("Loading User Style", Nothing)
            Try
                ' Any failure while reading or applying the stored colors falls back to Indigo and
                ' Cyan, so a broken setting cannot stop the window from opening.
                ExportResources.CurrentStyle.LoadStyle(WPFServiceLocator.ClientSettings.StylePrimaryColor.Value, WPFServiceLocator.ClientSettings.StyleSecondaryColor.Value)
            Catch ex As Exception
                ExportResources.CurrentStyle.LoadStyle(MDColor.MDColorNames.Indigo, MDColor.MDColorNames.Cyan)

            End Try
            If MainWindow IsNot Nothing Then
                MainWindow.Close()
                MainWindow = Nothing
            End If
            MainWindow = New WPFMainWindow()

            ' MainAsync is started without awaiting, so the window is created and shown while it
            ' runs.
            WPFServiceLocator.MainViewModel.MainAsync()
        End If
        MainWindow.Show()
    End Sub

    Private Sub FrameworkApplication_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        log.Info("Shutdown done, Exiting Application", Nothing)
        LogService.EndSession()
    End Sub


    Public Overridable Sub OnApplicationReady()
        log.Info("todo Service Application is ready for user interaction", Nothing)
        TodoServiceLocator.PreloadDefinitions = WPFServiceLocator.ClientEnvironment.Workspace.Resource.PreloadDefinitions
    End Sub

    Public Sub New()
        ' Closing windows does not end the application. Only an explicit Shutdown does, as in the
        ' Quit path or LetUserHandleError.
        ShutdownMode = ShutdownMode.OnExplicitShutdown
    End Sub

    ''' <summary>
    ''' Restart application
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Function Restart() As Task(Of System.Diagnostics.Process)

    ''' <summary>
    ''' Init Application for running (Display Splashscreen, Updates, Arguments)
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Function Initialize(sender As Object, e As StartupEventArgs) As Boolean

#Region "Error Handling"
    ''' <summary>
    ''' Contains compares exact types. An ObjectDisposedException, which derives from
    ''' InvalidOperationException, is therefore not ignored.
    ''' </summary>
    Private _IgnoreErrorTypes As New List(Of Type) From {GetType(Xceed.Wpf.DataGrid.DataGridInternalException), GetType(InvalidOperationException)}
    Private Sub UnhandledExceptionHandler(sender As Object, e As Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        Try
            If _IgnoreErrorTypes.Contains(e.Exception.GetType) Then
                log.Error(e.Exception, "Exception is on the Ignore List", Nothing)
                e.Handled = True
                Return
            End If
            ' Resume and Retry mark the exception handled and the dispatcher continues. FailFast
            ' and Quit leave it unhandled and end the process.
            Select Case TodoServiceLocator.GetService(Of ErrorHandlingService).HandleException(e.Exception)
                Case ErrorHandlingService.HandleResult.Resume
                    e.Handled = True

                Case ErrorHandlingService.HandleResult.FailFast
                    e.Handled = False
                    ' FailFast ends the process at once, so the Exit handler and
                    ' LogService.EndSession do not run.
                    Environment.FailFast("Unhandled Exception", e.Exception)

                Case ErrorHandlingService.HandleResult.Quit
                    e.Handled = False
                    ' The process exit code is the exception's hash code.
                    Shutdown(e.Exception.GetHashCode)

                ' Retry is still marked as handled, which keeps the dispatcher running.
                Case ErrorHandlingService.HandleResult.Retry
                    e.Handled = True
            End Select
        Catch ex As Exception
            ' A failure inside the handler itself ends the process immediately.
            Environment.FailFast("An exception occured while trying to handle an unhandled Exception", ex)
            e.Handled = False
        End Try
    End Sub


    ''' <summary>
    ''' The error is logged and flushed first, so the record survives a following FailFast or
    ''' Shutdown. When a main window exists, LetUserHandleError is started without awaiting and
    ''' Resume is returned at once. Otherwise a message box is shown and Quit is returned.
    ''' </summary>
    Public Function Handle(ex As Exception) As ErrorHandlingService.HandleResult Implements ErrorHandlingService.IExceptionHandler.Handle
        Try
            log.Fatal(ex, "UNHANDLED EXCEPTION", Nothing)
            log.Flush()
            If WPFMainWindow IsNot Nothing Then
                LetUserHandleError(ex)
                Return ErrorHandlingService.HandleResult.Resume
            Else
                MsgBox(ex.Message, , "Unbehandelte Ausnahme. todo wird beendet")
                Return HandleResult.Quit
            End If
        Catch exHandling As Exception
            log.Fatal(exHandling, "Error in Default ErrorHandling", Nothing)
            Return ErrorHandlingService.HandleResult.Quit
        End Try
    End Function

    Private _AlreadyHandling As Integer = 0

    Public Async Function LetUserHandleError(ex As Exception) As Task
        ' False from the error dialog shuts the application down with the exception's hash code as
        ' exit code. True leaves the application running.
        Dim res As Boolean = Await WPFMainWindow.RelayErrorMessage(ex, True)
        If res = False Then
            Me.Shutdown(ex.GetHashCode)
        End If
    End Function

#End Region

End Class
