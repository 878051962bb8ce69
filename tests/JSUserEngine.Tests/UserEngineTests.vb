Imports System.Reflection
Imports System.Runtime.InteropServices
Imports JSUserEngine.Scripting
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common

''' <summary>V8 runs only where its native library is served: linux-x64, not Arm64.</summary>
Public NotInheritable Class V8FactAttribute
    Inherits FactAttribute

    Public Sub New()
        If RuntimeInformation.ProcessArchitecture = Architecture.Arm64 Then
            Skip = "ClearScript V8 has no Arm64 native library (only linux-x64 is served)"
        End If
    End Sub
End Class

Public Class UserEngineTests

    Private Class AppHandler
        Implements ErrorHandlingService.IExceptionHandler

        Public Function Handle(ex As Exception) As ErrorHandlingService.HandleResult Implements ErrorHandlingService.IExceptionHandler.Handle
            Return ErrorHandlingService.HandleResult.Resume
        End Function
    End Class

    Shared Sub New()
        ' As the program's locator does: it registers the application's default exception handler;
        ' TodoServiceLocator (on first use) registers the ErrorHandlingService built on it, which
        ' every script engine fetches.
        TodoServiceLocator._Register(Of ErrorHandlingService.IExceptionHandler)(Function() New AppHandler())
    End Sub

    Private _Reported As Exception

    ''' <summary>Built as 017's ScriptingService builds it: the project's declarations, its error handler, host assemblies.</summary>
    Private Function MakeEngine(declarations As String) As UserEngine
        Return New UserEngine(declarations,
                              Function(ex)
                                  _Reported = ex
                                  Return ErrorHandlingService.HandleResult.Resume
                              End Function,
                              Assembly.GetAssembly(GetType(UserEngineTests)))
    End Function

    <V8Fact>
    Public Sub InstantObjectMadeByScriptBecomesDefinition()
        Dim engine = MakeEngine("function visitForm() { return TodoFactory.NewObject('visit', 'Besuch').AddText('place', 'Ort').AddDate('day', 'Tag'); }")
        Dim def = CType(engine.GetResult("visitForm"), InstantObjectFactory.InstantObject).ToDefinition()
        Assert.Equal("Besuch", def.Label)
        Assert.Equal({"place", "day"}, def.GetFields().Select(Function(f) f.ID))
        Assert.IsType(Of pelnevio.todoService.Definition.DefinitionDateTime)(def.FindDefinitionByID("day"))
    End Sub

    <V8Fact>
    Public Sub IncrementerFactoryGivesNextIdAfterFirst()
        Dim engine = MakeEngine("function nextNr(id) { return id + 10; }")
        ' As 017's BasicDefaultValueProvider builds the script.
        Dim factory = CType(engine.Evaluate("MakeIncrementerFactory(Scripting.ScriptLongIncrementer,100,nextNr)"), UniqIDFactory(Of Long))
        Assert.Equal(100L, factory.FirstID)
        Assert.Equal(110L, factory.NextID(factory.FirstID))
    End Sub

End Class
