' Hosts a user script engine for the WPF layer and hands out script-backed commands, drop handlers
' and async helpers that route their work through that one engine. Script errors and script
' messages come back to the service, which logs them or shows them as toast notifications.
' Commands and drop handlers are created on first request and cached by their script text. The
' file also chooses data grid cell templates from the field description stored on each column, and
' keeps one lazily built object cache per definition ID over a customer database.
Imports pelnevio.todoService.Common
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Reflection
Imports pelnevio.todoService.Common.ConstantStrings
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.DBAccess
Imports Newtonsoft.Json.Linq
Imports JSUserEngine.Scripting
Imports pelnevio.todoService.Behaviors
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.DataGrid
Imports pelnevio.Common.WPFControls
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.todoService.FieldDefinitions

Public Class ScriptingService
    Implements UserEngine.IMessageOutput
    Implements IDictionary
    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())
    Public ReadOnly Property Engine As UserEngine

    Sub New(declarations As String)
        ' The engine gets the declarations text, the error callback and three assemblies: this
        ' one, the one holding ExportResources and the one holding BehaviorBase.
        _Engine = New UserEngine(declarations, New Func(Of Exception, pelnevio.Common.Utilities.ErrorHandlingService.HandleResult)(AddressOf OnScriptError), Assembly.GetAssembly(GetType(ScriptingService)), Assembly.GetAssembly(GetType(pelnevio.Common.WPFControls.ExportResources)), Assembly.GetAssembly(GetType(BehaviorBase)))
        ' Registering this instance sends the engine's messages to the Message method at the end
        ' of the class.
        Me._Engine.MessageReciever = Me
    End Sub

    ''' <summary>
    ''' JObject.FromObject turns the public members of data into a JSON object, which is stored
    ''' under the label with a status of Current.
    ''' </summary>
    Public Shared Sub SaveAsGeneric(definitionID As String, label As String, data As Object)
        Dim gen = New ArbitraryCustomerObject(definitionID)
        gen.WrappedObject.Label = label
        gen.WrappedObject.Data = JObject.FromObject(data)
        ' SaveAsync is called without waiting, so this method can return before the save finishes.
        TodoServiceLocator.CustomerDB.SaveAsync(gen, DocumentStati.Current)
    End Sub
    Public Delegate Function TaskDelegate() As [Object]
    ''' <summary>
    ''' The script function is called right away, and the AsyncProperty wraps the task that
    ''' CallAsync returns.
    ''' </summary>
    Public Function MakeAsyncProperty(scriptfunctionName As String, ParamArray args As Object()) As AsyncProperty
        Return New AsyncProperty(_Engine.CallAsync(scriptfunctionName, args))
    End Function
    Public Function MakeAsyncProperty(task As TaskDelegate) As AsyncProperty
        ' Task.Run starts the delegate at once on the thread pool. The script call overload
        ' wraps the task that CallAsync returns.
        Return New AsyncProperty(System.Threading.Tasks.Task.Run(Of Object)(Function() task()))
    End Function
    ''' <summary>
    ''' A task built with New Task is not started, so the caller must call Start (or
    ''' RunSynchronously) before awaiting it, or it never completes.
    ''' </summary>
    Public Function GetTask(del As TaskDelegate) As Task(Of Object)
        Return New Task(Of Object)(Function() del())
    End Function
    ''' <summary>
    ''' Returning Resume tells the engine to go on after the error has been logged and the user has
    ''' been shown a toast.
    ''' </summary>
    Private Function OnScriptError(arg As Exception) As pelnevio.Common.Utilities.ErrorHandlingService.HandleResult
        log.Error(arg, "ScriptEnginge Error", Nothing)
        WPFServiceLocator.NotifyUser("JavaScript Error: " & arg.Message, "_ToastNotification")
        Return ErrorHandlingService.HandleResult.Resume
    End Function


    ''' <summary>
    ''' Remembers one script function and its engine so the call can run later, possibly more than
    ''' once, through the instance method Execute.
    ''' </summary>
    Public Class DelayedCaller
        ''' <summary>
        ''' Shared by all instances and keyed by ID. Entries are added in the shared Execute and are
        ''' not removed in this class.
        ''' </summary>
        Private Shared _Cache As New Dictionary(Of String, DelayedCaller)
        Private _FunctionName As String
        Private _Engine As UserEngine
        Private _ID As String = ""
        ''' <summary>
        ''' The ID is a new GUID, created on the first read and kept for the life of the instance.
        ''' </summary>
        Public ReadOnly Property ID As String
            Get
                If _ID = "" Then _ID = Guid.NewGuid.ToString
                Return _ID
            End Get
        End Property

        ''' <summary>
        ''' Creates a caller, stores it in the shared cache under its fresh ID and returns it.
        ''' Despite the name, this does not run the function.
        ''' </summary>
        Public Shared Function Execute(functionName As String, engine As UserEngine) As DelayedCaller
            Dim i = New DelayedCaller(functionName, engine)
            _Cache(i.ID) = i
            Return _Cache(i.ID)
        End Function

        Private Sub New(functionName As String, engine As UserEngine)
            _FunctionName = functionName
            _Engine = engine
        End Sub

        ''' <summary>
        ''' Each call invokes the function again, with no arguments.
        ''' </summary>
        Public Function Execute() As Task(Of Object)
            Return _Engine.CallAsync(_FunctionName)
        End Function
    End Class
    ''' <summary>
    ''' Lets scripts decide whether a drag may drop on a target and what the drop does, with the
    ''' IDropInfo passed to the script.
    ''' </summary>
    Public Class ScriptDropHandler
        Implements IDropTarget
        Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())
        Private _Provider As ScriptingService
        Private _DragScript As String
        Private _DropScript As String

        Public Sub New(Provider As ScriptingService)
            _Provider = Provider
        End Sub

        Public Property DragScript As String
            Get
                Return _DragScript
            End Get
            Set(value As String)
                _DragScript = value
            End Set
        End Property

        Public Property DropScript As String
            Get
                Return _DropScript
            End Get
            Set(value As String)
                _DropScript = value
            End Set
        End Property

        ''' <summary>
        ''' Visual Basic's = treats Nothing as equal to "", so an unset DragScript also allows Copy.
        ''' A falsy script result leaves Effects as it was.
        ''' </summary>
        Public Async Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
            If DragScript = "" Then
                dropInfo.Effects = System.Windows.DragDropEffects.Copy
                Return
            End If
            Try
                ' This is an Async Sub, so the drag-drop framework does not wait for it. Effects
                ' may be set only after the script finishes.
                Dim result = Await _Provider.Engine.RunAsync(Of IDropInfo)(dropInfo, DragScript)
                If CBool(result) Then dropInfo.Effects = System.Windows.DragDropEffects.Copy
            Catch ex As Exception
                log.Warn(ex, "While executing DragScript", Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' The script's result is not used; the drop's effect comes only from the script's side
        ''' effects.
        ''' </summary>
        Public Async Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
            Try
                Dim result = Await _Provider.Engine.RunAsync(Of IDropInfo)(dropInfo, DropScript)
            Catch ex As Exception
                log.Warn(ex, "While executing DragScript", Nothing)
            End Try
        End Sub
    End Class
    Public MustInherit Class ScriptCommandBase
        Implements ICommand
        Protected _Provider As ScriptingService
        Protected _UserCommand As UserCommandPath
        Protected ReadOnly Property Engine As UserEngine
            Get
                Return _Provider._Engine
            End Get
        End Property

        ''' <summary>
        ''' Subclasses put the command's work here; Execute awaits it and turns any exception into a
        ''' toast message.
        ''' </summary>
        Public MustOverride Function _ExecuteAsync(parameter As Object) As Task
        Public Sub New(provider As ScriptingService)
            _Provider = provider
        End Sub
        Public Sub New(provider As ScriptingService, userCommand As UserCommandPath)
            _Provider = provider
            _UserCommand = userCommand
        End Sub
        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        ''' <summary>
        ''' The command is always enabled, so bound controls are never disabled by it.
        ''' </summary>
        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        ''' <summary>
        ''' Async Sub suits ICommand.Execute, but the caller is not waiting for the work to finish.
        ''' The Try block is the only place that catches its errors.
        ''' </summary>
        Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
            Try
                Await _ExecuteAsync(parameter)
            Catch ex As Exception
                WPFServiceLocator.NotifyUser("Fehler: " & ex.Message, "_ToastNotification")
            End Try
        End Sub
    End Class

    Public Class UserScriptCommand
        Inherits ScriptCommandBase
        Protected _Script As String

        Sub New(script As String, service As ScriptingService)
            MyBase.New(service)
            _Script = script
        End Sub
        Public Overrides Async Function _ExecuteAsync(parameter As Object) As Task
            ' A missing command parameter is replaced by an empty string, so the script receives a
            ' value that is not Nothing.
            If parameter Is Nothing Then parameter = ""
            Await Engine.RunAsync(parameter, _Script)
        End Function
    End Class

    Private _DropHandlers As Dictionary(Of String, ScriptDropHandler)
    ''' <summary>
    ''' Gives one handler per script text, so bindings that use the same script share an instance.
    ''' The script becomes the DropScript, and the DragScript stays unset, so DragOver always allows
    ''' Copy.
    ''' </summary>
    Default Public ReadOnly Property DropHandler(script As String) As ScriptDropHandler
        Get
            If _DropHandlers Is Nothing Then _DropHandlers = New Dictionary(Of String, ScriptDropHandler)
            If Not _DropHandlers.ContainsKey(script) Then
                _DropHandlers(script) = New ScriptDropHandler(Me) With {
                    .DropScript = script
                }
            End If
            Return _DropHandlers(script)
        End Get
    End Property

    Private _Commands As Dictionary(Of String, UserScriptCommand)
    ''' <summary>
    ''' Caches one command per script text, created the first time that script is asked for.
    ''' </summary>
    Public ReadOnly Property UserCommand(script As String) As ICommand
        Get
            If _Commands Is Nothing Then _Commands = New Dictionary(Of String, UserScriptCommand)
            If Not _Commands.ContainsKey(script) Then
                _Commands(script) = New UserScriptCommand(script, Me)
            End If
            Return _Commands(script)
        End Get
    End Property

    Public Function GetItem(Of T As BehaviorBase)(key As String) As T Implements IDictionary.GetItem
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The engine evaluates the key as a script expression. Any failure is logged with the key as
    ''' the message, and fallback (Nothing by default) is returned.
    ''' </summary>
    Public Function TryGetItem(Of T As BehaviorBase)(key As String, Optional fallback As T = Nothing) As T Implements IDictionary.TryGetItem
        Try
            Return _Engine.GetResult(key)
        Catch ex As Exception
            log.Error(ex, key, Nothing)
            Return fallback
        End Try
    End Function

    Public Property Items As List(Of BehaviorBase) Implements IDictionary.Items
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As List(Of BehaviorBase))
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Called by the engine for script messages; the token is passed on to choose the notification
    ''' target.
    ''' </summary>
    Public Sub Message(msg As String, token As String) Implements UserEngine.IMessageOutput.Message
        WPFServiceLocator.NotifyUser(msg, token)
    End Sub
End Class

Public Class FieldTemplateSelector
    Inherits ContextualTemplateSelectorBase(Of FieldDescriptionBase)
    ''' <summary>
    ''' The context comes from the column's Tag for Xceed grid cells and from an attached selector
    ''' value for other containers. Anything that is not a FieldDescriptionBase gives Nothing.
    ''' </summary>
    Public Overrides Function GetContextFromContainer(container As DependencyObject) As FieldDescriptionBase
        Dim cell = TryCast(container, Xceed.Wpf.DataGrid.Cell)
        Dim ft As Object
        If cell IsNot Nothing Then
            ' The actions column has no field description in its Tag, so it gets the shared
            ' ActionsDescription instead.
            If cell.FieldName = "objectActions" Then
                Return ActionsDescription.Instance
            End If
            ft = cell.ParentColumn.Tag
        Else
            ft = DynamicTemplateSelector.GetSelectorContext(container)
        End If
        If ft Is Nothing Then Return Nothing
        Return TryCast(ft, FieldDescriptionBase)
    End Function

    ''' <summary>
    ''' A template name that is empty, or names a template that is not found, falls back to the base
    ''' class's selection.
    ''' </summary>
    Protected Overrides Function _SelectTemplate(item As Object, container As DependencyObject, context As FieldDescriptionBase) As DataTemplate
        Dim result As DataTemplate = Nothing
        If context IsNot Nothing AndAlso context.TemplateName <> "" Then
            result = WPFServiceLocator.TryGetDataTemplate(context.TemplateName, Nothing)
        End If
        If result IsNot Nothing Then Return result
        Return MyBase._SelectTemplate(item, container, context)
    End Function
End Class

''' <summary>
''' Describes the row actions column with one shared instance whose template is
''' SubLibraryActionTemplate.
''' </summary>
Public Class ActionsDescription
    Inherits FieldDescriptionBase
    Private Shared _Instance As New ActionsDescription With {
        .TemplateName = "SubLibraryActionTemplate"
    }
    Public Shared ReadOnly Property Instance As ActionsDescription
        Get
            Return _Instance
        End Get
    End Property

    Public Overrides Function GetPropertyPath() As String
        ' In a WPF binding, "." binds to the row item itself, not to one of its properties.
        Return "."
    End Function
End Class

''' <summary>
''' Gives out one manager per definition ID, each holding a cache over the database passed to the
''' constructor.
''' </summary>
Public Class ArbitraryCustomerObjectManagerService
    Private _Database As CustomerDB
    Sub New(database As CustomerDB)
        _Database = database
    End Sub
    Public Class ArbitraryCustomerObjectManager
        Private _DefinitionID As String
        Private _Service As ArbitraryCustomerObjectManagerService
        Sub New(definitionID As String, service As ArbitraryCustomerObjectManagerService)
            _DefinitionID = definitionID
            _Service = service
        End Sub
        Private _Cache As Common.ArbitraryCustomerObjectCache
        Public ReadOnly Property Cache As Common.ArbitraryCustomerObjectCache
            Get
                ' The cache is built on first access, so no database work happens until Cache is
                ' read.
                If _Cache Is Nothing Then _Cache = New Common.ArbitraryCustomerObjectCache(_Service._Database, _DefinitionID)
                Return _Cache
            End Get
        End Property
    End Class
    Private _Managers As Dictionary(Of String, ArbitraryCustomerObjectManager)
    ''' <summary>
    ''' A new manager is made the first time an ID is used, and later lookups with the same ID
    ''' return that instance and its cache.
    ''' </summary>
    Default Public ReadOnly Property Manager(definitionID As String) As ArbitraryCustomerObjectManager
        Get
            If _Managers Is Nothing Then _Managers = New Dictionary(Of String, ArbitraryCustomerObjectManager)
            If Not _Managers.ContainsKey(definitionID) Then _Managers(definitionID) = New ArbitraryCustomerObjectManager(definitionID, Me)
            Return _Managers(definitionID)
        End Get
    End Property
End Class
