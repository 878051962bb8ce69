/*
 * Runs one script per call in a fresh V8 engine and waits asynchronously for the script to signal
 * completion. RunScriptAsync fills a wrapper template with the user script, the instance
 * declarations and shared internal declarations. It exposes a ScriptHandler as _scriptHandler plus
 * any caller objects, executes the text, then awaits the handler's Done event. Nothing on the C#
 * side sets Done, so completion depends on script code calling Set; success means the error text
 * is still "{}". Both templates are loaded lazily from script resources and cached in static
 * fields.
 */
using CosmosDBResources;
using pelnevio.Common.Logging;
using Microsoft.ClearScript.V8;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.ClearScript;
using NLog;

namespace Scripting
{
    public class AsyncScriptEngine 
    {
        private static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());

        private static string _ScriptWrapper = "";
        public static string ScriptWrapper { 
            get
            {
                // An empty string marks the cache as not yet loaded; First throws if no resource
                // with that file name exists.
                if (_ScriptWrapper == "")
                {
                    _ScriptWrapper = Resources.GetScript().First(x => x.FileName == "scriptwrapper.txt").Body;
                }

                return _ScriptWrapper;
            }
        }
        private static string _InternalDeclarations = "";
        public static string InternalDeclarations
        {
            get
            {
                if (_InternalDeclarations == "")
                {
                    _InternalDeclarations = Resources.GetScript().First(x => x.FileName == "ScriptEngineFunctions.js").Body;
                }

                return _InternalDeclarations;
            }
        }



        /// <summary>
        /// Extra script text passed to the wrapper as format argument {1}; stays empty when the
        /// parameterless constructor is used.
        /// </summary>
        private string _Declarations = "";
        public AsyncScriptEngine(string declarations)
        {
            _Declarations = declarations;
        }

        public AsyncScriptEngine()
        {
        }

        public Task<bool> RunScriptAsync(string script)
        {
            return RunScriptAsync(script, null);
        }

        /// <summary>
        /// Owns one V8ScriptEngine and disposes it at most once, so the using block in
        /// RunScriptAsync releases the engine after each run.
        /// </summary>
        public class EngineWrapper : IDisposable
        {
            private bool disposedValue;

            public V8ScriptEngine Engine;
            public EngineWrapper()
            {
                Engine = new V8ScriptEngine();
            }

            protected virtual void Dispose(bool disposing)
            {
                if (!disposedValue)
                {
                    if (disposing)
                    {
                        Engine.Dispose();
                    }
                    disposedValue = true;
                }
            }

            public void Dispose()
            {
                // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
                Dispose(true);
            }
        }

        /// <summary>
        /// Host object through which a running script reports completion via Done and failure via
        /// ReportError.
        /// </summary>
        public class ScriptHandler
        {
            private static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());
            private AsyncManualResetEvent _Done;

            public AsyncManualResetEvent Done
            {
                get
                {
                    return _Done;
                }
            }

            public string Error
            {
                get
                {
                    return _Error;
                }
            }
            /// <summary>
            /// "{}" means no error was reported; RunScriptAsync compares against this exact text,
            /// so any other string counts as failure.
            /// </summary>
            private string _Error = "{}";

            public ScriptHandler()
            {
                _Done = new AsyncManualResetEvent();
            }

            public void ReportError(string errJson)
            {
                _Error = errJson;
            }
        }

        public async Task<bool> RunScriptAsync(string script, IDictionary<string, object> exposedObjects)
        {

            using (var wrappedEngine = new EngineWrapper())
            {
                try {

                    // The template takes the script as {0}, instance declarations as {1} and
                    // internal declarations as {2}; literal braces in the template must be doubled
                    // or Format throws a FormatException.
                    var scriptR = String.Format(ScriptWrapper, script, _Declarations, InternalDeclarations);

                    var handler = new ScriptHandler();

                    wrappedEngine.Engine.AddHostType(typeof(System.Threading.Tasks.Task));
                    wrappedEngine.Engine.AddHostType(typeof(TaskScripting));
                    // Host objects must be added before Execute so the wrapper code can reach them
                    // while it runs.
                    wrappedEngine.Engine.AddHostObject("_scriptHandler", handler);

                    if (exposedObjects != null && exposedObjects.Count > 0)
                    {
                        foreach (var obj in exposedObjects)
                        {
                            wrappedEngine.Engine.AddHostObject(obj.Key, obj.Value);
                        }
                    }
                    log.Trace(scriptR);

                    wrappedEngine.Engine.Execute(scriptR);
                    // Returns only after Set is called on Done; if the script never calls it, this
                    // await never completes and the engine stays undisposed.
                    await handler.Done.WaitAsync();

                    // For example, an error JSON such as {"message":"x"} yields false, while the
                    // untouched default yields true.
                    return (handler.Error == "{}");
                }
                catch (Exception ex)
                {
                    // Any host-side failure, including a format error or a script exception thrown
                    // by Execute, is logged and reported as false rather than rethrown.
                    log.Error(ex, "Host Error while executing script");
                    return false;
                }
            }
        }
    }


}
