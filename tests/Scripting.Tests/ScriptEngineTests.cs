/*
 * Runs the scripting engines on ClearScript V8. Most tests build a DynamicScriptEngine from the
 * declarations script in Resources plus their own user script, call into it, and check the
 * returned value or the error. The last test does the same with an AsyncScriptEngine built from a
 * setup script. Errors the engine passes to its callback are kept in _Reported, and the tests
 * inspect that field afterwards. The static constructor fills SimpleIoc.Default once, before any
 * test, and the error-path test later fetches ErrorHandlingService from it. Every test is marked
 * V8Fact, so the whole class is skipped in an Arm64 process.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using CosmosDBResources;
using GalaSoft.MvvmLight.Ioc;
using Microsoft.ClearScript;
using pelnevio.Common.Utilities;
using Xunit;

namespace Scripting.Tests
{
    /// <summary>V8 runs only where its native library is served: linux-x64, not Arm64.</summary>
    public sealed class V8FactAttribute : FactAttribute
    {
        /// <summary>
        /// Setting Skip makes xUnit report the test as skipped without running it.
        /// ProcessArchitecture is the architecture of the running process, not the machine, so an
        /// x64 process emulated on an Arm64 machine still runs the tests.
        /// </summary>
        public V8FactAttribute()
        {
            if (RuntimeInformation.ProcessArchitecture == Architecture.Arm64)
                Skip = "ClearScript V8 has no Arm64 native library (only linux-x64 is served)";
        }
    }

    /// <summary>
    /// Plain object that is passed into scripts as host, which read host.Value from it.
    /// </summary>
    public class Host
    {
        public int Value { get; set; }
    }

    public class ScriptEngineTests
    {
        /// <summary>
        /// Answers Resume for every exception, so the default handler never stops the test run.
        /// </summary>
        class AppHandler : ErrorHandlingService.IExceptionHandler
        {
            public ErrorHandlingService.HandleResult Handle(Exception ex) => ErrorHandlingService.HandleResult.Resume;
        }

        static ScriptEngineTests()
        {
            // As the program registers them: the application's default exception handler, then
            // the ErrorHandlingService built on it, which every DynamicScriptEngine fetches.
            SimpleIoc.Default.Register<ErrorHandlingService.IExceptionHandler>(() => new AppHandler());
            SimpleIoc.Default.Register<ErrorHandlingService>();
        }

        /// <summary>
        /// First throws InvalidOperationException when no resource has exactly this file name; the
        /// == comparison is case-sensitive.
        /// </summary>
        static string Script(string fileName) => Resources.GetScript().First(x => x.FileName == fileName).Body;

        /// <summary>
        /// Only the callback in MakeEngine sets this field. xUnit creates a new instance of the
        /// class for each test, so it is null at the start of every test.
        /// </summary>
        Exception _Reported;

        // Built as 009's UserEngine builds it: the todo declarations, a newline, the user script.
        DynamicScriptEngine MakeEngine(string userScript) =>
            new DynamicScriptEngine(Script("TodoScriptEngineDeclarations.js") + Environment.NewLine + userScript,
                ex => { _Reported = ex; return ErrorHandlingService.HandleResult.Resume; });

        [V8Fact]
        public async Task HostScriptReadsHostValueAndReturnsResult()
        {
            // The user script only defines twice; the declarations script prepended by MakeEngine
            // supplies _RunTodoHostScriptAsync, which receives the host and the source of an async
            // function. With Value 20 the result is 20 * 2 + 1 = 41.
            var engine = MakeEngine("function twice(x) { return x * 2; }");
            var result = await engine.CallAsync("_RunTodoHostScriptAsync", new Host { Value = 20 },
                "async function (host) { await null; return twice(host.Value) + 1; }");
            // Convert.ToInt32 accepts the JavaScript number whether it comes back as an integer or
            // as a double.
            Assert.Equal(41, Convert.ToInt32(result));
        }

        [V8Fact]
        public async Task ConsoleInputRunsThroughInstantScriptWrapper()
        {
            var engine = MakeEngine("");
            // string.Format puts the body at the wrapper's placeholder. With Value 7 the body
            // returns 7 * 3 = 21, which the test compares as text.
            var script = string.Format(Script("instantscriptwrapper.txt"), "var v = { a: host.Value };\nreturn v.a * 3;");
            var result = await engine.CallAsync("_RunTodoHostScriptAsync", new Host { Value = 7 }, script);
            Assert.Equal("21", result.ToString());
        }

        [V8Fact]
        public async Task AsyncScriptFunctionAwaitsHostTaskAndReturnsResult()
        {
            // The function awaits a host Task converted to a promise before returning 2 + 3 = 5.
            var engine = MakeEngine("async function sumAsync(a, b) { await Task.Delay(10).ToPromise(); return a + b; }");
            var result = await engine.CallAsync("sumAsync", 2, 3);
            Assert.Equal(5, Convert.ToInt32(result));
        }

        [V8Fact]
        public async Task FailingAsyncFunctionThrowsWithScriptErrorMessage()
        {
            var engine = MakeEngine("async function failAsync() { await null; throw new Error('no customer'); }");
            // ThrowsAsync requires the exception to be exactly System.Exception, not a derived
            // type, and its message must carry the text thrown in the script.
            var ex = await Assert.ThrowsAsync<Exception>(() => engine.CallAsync("failAsync"));
            Assert.Contains("no customer", ex.Message);
        }

        [V8Fact]
        public void ScriptThatThrowsAtStartIsReportedToErrorHandler()
        {
            var engine = MakeEngine("throw new Error('bad project script');");
            // The user script throws while it starts up. The test passes only if neither the
            // constructor nor Evaluate throws and the failure has reached the callback as a
            // ScriptEngineException.
            engine.Evaluate("1");
            Assert.IsType<ScriptEngineException>(_Reported);
            Assert.Contains("bad project script", _Reported.Message);
        }

        [V8Fact]
        public void ScriptErrorPassedToErrorHandlingServiceReachesEngineHandler()
        {
            var engine = MakeEngine("function check(v) { if (v < 0) throw new Error('negative'); return v; }");
            // check(-1) throws because -1 < 0. ThrowsAny also accepts types derived from
            // ScriptEngineException.
            var ex = Assert.ThrowsAny<ScriptEngineException>(() => engine.Script.InvokeMethod("check", -1));
            // The application's unhandled-exception path hands errors to the service.
            SimpleIoc.Default.GetInstance<ErrorHandlingService>().HandleException(ex);
            // Same checks reference identity: the very exception handed to the service must reach
            // this engine's callback.
            Assert.Same(ex, _Reported);
        }

        [V8Fact]
        public async Task OneShotScriptReportsSuccessOrFailure()
        {
            // The setup script defines limit = 4. The test expects RunScriptAsync to return true
            // when the script completes and false when it throws, even though both scripts share
            // the same setup.
            var engine = new AsyncScriptEngine("var limit = 4;");
            Assert.True(await engine.RunScriptAsync("await null; if (limit !== 4) throw new Error('limit');"));
            Assert.False(await engine.RunScriptAsync("await null; throw new Error('limit');"));
        }
    }
}
