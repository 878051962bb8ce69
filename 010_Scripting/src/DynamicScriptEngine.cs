/*
 * Hosts a long-lived V8 engine that is created lazily on first use and then queried or called into
 * by the host. Before startup, callers may register assemblies, named types and named objects.
 * startEngine exposes these along with a fixed set of helper types, runs the internal and caller
 * declarations, and sets Running, after which further registrations are refused. CallAsync hands
 * function names ending in "Async" to the script function _runAsync with an AsyncScriptHandler and
 * awaits its Done signal. Errors go to the caller's delegate, which the constructor also registers
 * with the ErrorHandlingService. DynamicHelper reads any object's member by name through the C#
 * runtime binder.
 */
using CosmosDBResources;
using GalaSoft.MvvmLight.Ioc;
using pelnevio.Common.Logging;
using pelnevio.Common.Utilities;
using Microsoft.ClearScript;
using Microsoft.ClearScript.V8;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

namespace Scripting
{
    public static class DynamicHelper
    {
        /// <summary>
        /// Builds a GetMember binder for memberName in the context of obj's runtime type and
        /// invokes it through a call site, so the member is resolved at run time; obj must not be
        /// null because GetType is called on it.
        /// </summary>
        public static dynamic GetDynamicMember(object obj, string memberName)
        {
            var binder = Microsoft.CSharp.RuntimeBinder.Binder.GetMember(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, memberName, obj.GetType(),
                new[]
                {
                    Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo.Create(
                    Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null)
                });
            var callsite = System.Runtime.CompilerServices.CallSite<Func<System.Runtime.CompilerServices.CallSite, object, object>>.Create(binder);
            return (callsite.Target(callsite, obj));
        }
    }

    public class DynamicScriptEngine : IDisposable, ErrorHandlingService.IExceptionHandler<ScriptEngineException>, ErrorHandlingService.IExceptionHandler
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        private HostFunctions _HostFunctions;
        private ExtendedHostFunctions _XHostFunctions;
        private string _Declarations;
        private Type[] _KnownTypes;

        private Dictionary<string, Type> _NamedTypes;
        private Dictionary<string, object> _NamedObjects;

        private V8ScriptEngine _Engine;
        private List<Assembly> _UserAssemblies = new List<Assembly>();
        /// <summary>
        /// Exposes mscorlib's System namespace to script as clr; user assemblies are appended to it
        /// when the engine starts.
        /// </summary>
        private HostTypeCollection SysTypeColl = new HostTypeCollection("mscorlib", "System");

        /// <summary>
        /// The engine is not built here: hosttypes are kept for startEngine, and this instance is
        /// registered with the ErrorHandlingService as the handler for ScriptEngineException.
        /// </summary>
        public DynamicScriptEngine(string declarations, Func<Exception, ErrorHandlingService.HandleResult> errorHandler, params Type[] hosttypes)
        {
            _ErrorHandler = errorHandler;
            _Declarations = declarations;
            Running = false;
            _KnownTypes = hosttypes;
            _NamedTypes = new Dictionary<string, Type>();
            _NamedObjects = new Dictionary<string, object>();
            ((ErrorHandlingService)SimpleIoc.Default.GetService(typeof(ErrorHandlingService))).Register<ScriptEngineException>(this, false);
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

        private Func<Exception, ErrorHandlingService.HandleResult> _ErrorHandler;

        /// <summary>
        /// Both handler interfaces forward to the delegate given to the constructor and return its
        /// result unchanged.
        /// </summary>
        ErrorHandlingService.HandleResult ErrorHandlingService.IExceptionHandler<ScriptEngineException>.Handle(ScriptEngineException ex)
        {
            return _ErrorHandler(ex);
        }

        ErrorHandlingService.HandleResult ErrorHandlingService.IExceptionHandler.Handle(Exception ex)
        {
            return _ErrorHandler(ex);
        }

        /// <summary>
        /// Every member that reaches the engine goes through this getter, so the first such call
        /// starts it; once startEngine has assigned _Engine, later accesses return that engine even
        /// if the rest of startup failed.
        /// </summary>
        private V8ScriptEngine Engine
        {
            get
            {
                if (_Engine == null) startEngine(_KnownTypes);
                return _Engine;
            }
        }
        /// <summary>
        /// Returns false whenever Running is true, because the registered collections are read only
        /// by startEngine.
        /// </summary>
        public bool RegisterAssembly(Assembly ass)
        {
            if (!this.Running)
            {
                _UserAssemblies.Add(ass);
                return true;
            }
            else return false;
        }
        public bool RegisterType(string name, Type type)
        {
            if (!this.Running)
            {
                // A repeated name replaces the earlier type rather than throwing.
                _NamedTypes[name] = type;
                return true;
            }
            else return false;
        }
        public bool RegisterObject(string name, object obj)
        {
            if (!this.Running)
            {
                _NamedObjects[name] = obj;
                return true;
            }
            else return false;
        }
        /// <summary>
        /// Set to true by startEngine after the declarations run; the setter is public, so callers
        /// can also change it.
        /// </summary>
        public bool Running { get; set; }

        public object Evaluate(string script)
        {
            return Engine.Evaluate(script);
        }

        public object Invoke(string functionName)
        {
            return Script.InvokeMethod(functionName);
        }

        /// <summary>
        /// Names ending in "Async" are looked up as script properties and passed, with an
        /// AsyncScriptHandler and the arguments wrapped in a ParamArray, to the script's _runAsync
        /// function, after which the call waits for Done; other names are invoked directly and
        /// their value returned.
        /// </summary>
        public async Task<object> CallAsync(string functionName, params object[] args)
        {
            try
            {
                if (functionName.EndsWith("Async"))
                {
                    var Handler = new AsyncScriptHandler();

                    object returnObject = GetProperty(functionName);

                    Script.InvokeMethod("_runAsync", Handler, returnObject, new ParamArray(args.ToArray()));


                    await Handler.Done.WaitAsync();

                    // Any reported error text other than "{}" becomes an exception carrying that
                    // text, which the catch below logs and rethrows.
                    if (Handler.Error != "{}")
                    {
                        throw new Exception(Handler.Error);
                    }

                    return Handler.Result;

                }
                else
                {

                    return Script.InvokeMethod(functionName, args);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while Evaluating Script");
                throw ex;
            }
        }

        public object GetProperty(string callbackName)
        {
            return Script.GetProperty(callbackName);
        }

        public ScriptObject Script
        {
            get
            {
                return (ScriptObject)Engine.Script;
            }
        }

        /// <summary>
        /// Order matters here: everything the declarations use must be added to the engine before
        /// Execute runs them.
        /// </summary>
        private void startEngine(IEnumerable<Type> hosttypes)
        {
            try
            {

                _HostFunctions = new HostFunctions();
                _XHostFunctions = new ExtendedHostFunctions();

                _Engine = new V8ScriptEngine();
                _Engine.AddHostObject("_host", _HostFunctions);
                _Engine.AddHostObject("_xhost", _XHostFunctions);
                _Engine.AddHostType(typeof(System.Threading.Tasks.Task));
                _Engine.AddHostType(typeof(TaskScripting));
                _Engine.AddHostType(typeof(ParamArray));
                _Engine.AddHostType(typeof(NetWrappers));
                _Engine.AddHostType(typeof(ScriptEnumerable));

                // Exposes List<Object> to script under the name List.
                _Engine.AddHostType("List", typeof(List<Object>));

                foreach (var ass in _UserAssemblies)
                {
                    SysTypeColl.AddAssembly(ass);
                }
                _Engine.AddHostObject("clr", SysTypeColl);


                _Engine.AddHostType("AsyncHandler", typeof(AsyncScriptHandler));

                // Internal declarations come first, so both sets run in one Execute call with the
                // internal code executed before the caller's.
                var full = InternalDeclarations + _Declarations;

                foreach (var type in hosttypes)
                {
                    _Engine.AddHostType(type);
                }

                foreach (var v in _NamedTypes)
                {
                    _Engine.AddHostType(v.Key, v.Value);
                }

                foreach (var v in _NamedObjects)
                {
                    _Engine.AddHostObject(v.Key, v.Value);
                }


                // Logs the global property names before and after Execute, showing which names the
                // declarations added.
                foreach (var prop in Script.PropertyNames)
                {
                    log.Debug("Before Property: " + prop);
                }



                _Engine.Execute(full);

                foreach (var prop in Script.PropertyNames)
                {
                    log.Debug("After Property: " + prop);
                }



                this.Running = true;

            }
            catch (ScriptEngineException ex)
            {
                // A script error leaves Running unchanged and goes to the error handler instead of
                // propagating to the caller.
                log.Warn(ex, "Error in Script");
                _ErrorHandler(ex);
            }
            catch (Exception ex)
            {
                // Any other failure also goes to the error handler and explicitly clears Running.
                log.Error(ex, "Exception while executing Script");
                _ErrorHandler(ex);
                this.Running = false;
            }
        }

        #region IDisposable Support
        private bool disposedValue = false;

        /// <summary>
        /// Disposes the engine only if it was ever created; repeated calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (_Engine != null) _Engine.Dispose();
                }

                disposedValue = true;
            }
        }

        /// <summary>
        /// Implemented explicitly, so callers must cast to IDisposable or use a using statement to
        /// dispose.
        /// </summary>
        void IDisposable.Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
        }
        #endregion
    }
}
