' Wraps a script and a host object as an observable value. When the base class asks for the value,
' the host's own engine runs the script against that host. The outcome comes back as a successful
' Result.
Imports System.Threading
Imports pelnevio.Common
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Namespace Scripting
Public Class AsyncScriptResult(Of THostObject As UserEngine.IEngineProvider)
    Inherits ObservableValueBase(Of Object)
    Private _Script As String
    Private _Host As THostObject

    Public Sub New(script As String, host As THostObject)
        MyBase.New(True)
        _Script = script
        _Host = host
    End Sub

    Protected Overrides Async Function _GetValueAsync() As Threading.Tasks.Task(Of Result(Of Object))
        Dim val = Await _Host.Engine.RunAsync(Of THostObject)(_Host, _Script)
        Return Result(Of Object).FromValue(val)
    End Function

End Class
End Namespace
