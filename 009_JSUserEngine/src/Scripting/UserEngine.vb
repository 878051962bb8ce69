' Hosts user JavaScript in a dynamic script engine and provides a keyed observable collection that
' scripts can create. UserEngine loads declarations from embedded resources and puts them before
' the user script, then builds the engine. It registers named types and assemblies so scripts can
' reach host code. Callers then run scripts, call functions, evaluate expressions or read
' properties through the instance. HashableCollection keeps a string-keyed dictionary alongside
' its list whenever a key function is set.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports CosmosDBResources
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common

Namespace Scripting
Public Class HashableCollection(Of T)
    Inherits ObservableCollection(Of T)

    Private _ItemHash As Dictionary(Of String, T)
    Private ReadOnly Property ItemHash As Dictionary(Of String, T)
        Get
            ' Created on first use; items added before KeyMaker was assigned never enter the
            ' dictionary.
            If _ItemHash Is Nothing Then _ItemHash = New Dictionary(Of String, T)
            Return _ItemHash
        End Get
    End Property

    Public Function HasKey(key As String) As Boolean
        Return ItemHash.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Looks up by key only, through the dictionary indexer, so an unknown key throws
    ''' KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property Index(key As String) As T
        Get
            Return ItemHash(key)
        End Get

    End Property

    'item, key
    Public Delegate Function KeyDelegate(item As T) As String
    Private _KeyMaker As KeyDelegate

    Public Property KeyMaker As KeyDelegate
        Get
            Return _KeyMaker
        End Get
        Set(value As KeyDelegate)
            _KeyMaker = value
        End Set
    End Property

    ''' <summary>
    ''' Hides the base Add rather than overriding it, so adding through a base-typed reference or
    ''' Insert skips the key index. Two items with the same key both stay in the list, but the
    ''' dictionary keeps only the later one.
    ''' </summary>
    Public Sub Add(item As T)
        MyBase.Add(item)
        If KeyMaker IsNot Nothing Then
            ItemHash(KeyMaker(item)) = item
        End If
    End Sub

    Public Sub Remove(item As T)
        If MyBase.Remove(item) Then
            If KeyMaker IsNot Nothing Then
                Dim key As String = KeyMaker(item)
                Dim existing As T
                ' The entry is dropped only if it still points at this item, since a later item
                ' with the same key may have replaced it.
                If ItemHash.TryGetValue(key, existing) AndAlso Object.Equals(existing, item) Then
                    ItemHash.Remove(key)
                End If
            End If
        End If
    End Sub

End Class

Public Class UserEngine
    Private _ScriptEngine As Global.Scripting.DynamicScriptEngine
    Private Shared _InternalDeclarations As String
    Private Shared ReadOnly Property InternalDeclarations As String
        Get
            ' In Visual Basic an unset string compares equal to "", so the first access loads the
            ' resource. First() throws if no script resource has that file name.
            If _InternalDeclarations = "" Then
                _InternalDeclarations = (From x As StaticResource In Resources.GetScript()
                                         Where x.FileName = "TodoScriptEngineDeclarations.js"
                                         Select x.Body).First()
            End If
            Return _InternalDeclarations
        End Get
    End Property

    Private Shared _InstantScriptWrapper As String
    Public Shared ReadOnly Property InstantScriptWrapper As String
        Get
            If _InstantScriptWrapper = "" Then
                _InstantScriptWrapper = (From x As StaticResource In Resources.GetScript()
                                         Where x.FileName = "instantscriptwrapper.txt"
                                         Select x.Body).First()
            End If
            Return _InstantScriptWrapper
        End Get
    End Property

#Region "Messaging"

    Public Interface IMessageOutput
        Sub Message(ByVal msg As String, ByVal token As String)
    End Interface

    Private _MessageReciever As IMessageOutput
    Public Property MessageReciever As IMessageOutput
        Get
            Return _MessageReciever
        End Get
        Set(value As IMessageOutput)
            _MessageReciever = value
            ' Every assignment re-registers the object under the script name Messenger, replacing
            ' what scripts see.
            _ScriptEngine.RegisterObject("Messenger", _MessageReciever)
        End Set
    End Property

#End Region


    Public Shared Function Sanitize(text As String) As String
        ' Accepts one or more ASCII letters, digits or underscores, for example "my_var1"; "a-b"
        ' or an empty string throws. Because $ also matches before a final newline, "abc" followed
        ' by a newline passes.
        Dim rg As New Regex("^[a-zA-Z0-9_]+$")
        If rg.Match(text).Success = False Then
            Throw New ArgumentException($"{text} is not a clean Javascript Name")
        End If
        Return text
    End Function


    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Interface IEngineProvider
        ReadOnly Property Engine As UserEngine
    End Interface

    Public Sub New(userScript As String, exceptionHandler As Func(Of Exception, ErrorHandlingService.HandleResult), ParamArray hostAssemblies As Assembly())
        ' The declarations come first, separated by a newline, so the user script can use anything
        ' they define.
        Dim fullScript As String = InternalDeclarations & System.Environment.NewLine & userScript
        ' No types are passed here; each exposed type is registered by name below.
        _ScriptEngine = New Global.Scripting.DynamicScriptEngine(fullScript, exceptionHandler, New Type() {})
        _ScriptEngine.RegisterType("TodoFactory", GetType(pelnevio.todoService.Common.InstantObjectFactory))
        _ScriptEngine.RegisterType("Obs", GetType(pelnevio.todoService.Common.ObservableScriptObject))
        ' Scripts create keyed collections through ObsCol, typed over Object.
        _ScriptEngine.RegisterType("ObsCol", GetType(HashableCollection(Of Object)))
        _ScriptEngine.RegisterAssembly(Assembly.GetAssembly(GetType(pelnevio.Common.Utilities.DateRanges)))
        _ScriptEngine.RegisterAssembly(Assembly.GetAssembly(GetType(UserEngine)))
        _ScriptEngine.RegisterAssembly(Assembly.GetAssembly(GetType(TodoServiceLocator)))
        'add passed assemblies (Database Service, Data Contracts, or actual context object)
        For Each a In hostAssemblies
            _ScriptEngine.RegisterAssembly(a)
        Next
    End Sub

    Public Function RunAsync(Of T)(hostObject As T, script As String) As Task(Of Object)
        ' Passes the host and the script text to the script-side function _RunTodoHostScriptAsync,
        ' which the loaded script text is expected to define. AsyncScriptResult obtains its value
        ' through this call.
        Return _ScriptEngine.CallAsync("_RunTodoHostScriptAsync", hostObject, script)
    End Function

    Public Function CallAsync(functionName As String, ParamArray arg() As Object) As Task(Of Object)
        Return _ScriptEngine.CallAsync(functionName, arg)
    End Function

    Public Function GetResult(functionName As String) As Object
        ' Invokes the named script function with no arguments and returns its result
        ' synchronously.
        Return _ScriptEngine.Invoke(functionName)
    End Function

    Public Function Evaluate(script As String) As Object
        Return _ScriptEngine.Evaluate(script)
    End Function
    Public Function GetScriptProperty(propertyName As String) As Object
        Return _ScriptEngine.GetProperty(propertyName)
    End Function

End Class
End Namespace
