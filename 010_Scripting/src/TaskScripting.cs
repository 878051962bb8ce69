/*
 * Adapts script functions to .NET delegates and commands, and .NET tasks to script promises. Each
 * ToPromise variant builds a promise through the current engine's Promise constructor. Its
 * executor attaches a continuation that settles the promise when the task ends, so a ClearScript
 * engine must be current at call time.
 */
using GalaSoft.MvvmLight.CommandWpf;
using pelnevio.Common.Logging;
using System;
using NLog;
using Microsoft.ClearScript;
using System.Threading.Tasks;

namespace Scripting {
    public static class TaskScripting {
        static LogService log = new LogService(LogManager.GetCurrentClassLogger());

        /// <summary>
        /// Each execution calls the dynamic script function with the command parameter.
        /// </summary>
        public static RelayCommand<object> Command(dynamic action) {
            return new MyRelayCommand((p) => action(p), false);
        }

        public static Action<string> StringAction(dynamic action) {
            return (p) => action(p);
        }

        public static void LogDebug(string message) {
            log.Debug(message);
        }

        delegate void Executor(dynamic resolve, dynamic reject);
        public static dynamic ToPromise(this Task task) {
            // Invoke with true calls Promise as a constructor, like new Promise(executor). The
            // Executor cast gives the lambda a delegate type the engine can hand to script.
            return ((ScriptObject)ScriptEngine.Current.Script.Promise).Invoke(true, (Executor)((resolve, reject) => {
	            task.ContinueWith((t) => {
		            // Faulted and canceled tasks both reject. A canceled task has a null
		            // Exception, so reject receives null.
		            if (t.Status == TaskStatus.RanToCompletion) {
                        resolve();
                    }
		            else {
                        reject(t.Exception);
                    }
	            });
            }));
        }

        public static dynamic ToPromise<T>(this Task<T> task) {
            return ((ScriptObject)ScriptEngine.Current.Script.Promise).Invoke(true, (Executor)((resolve, reject) => {
	            task.ContinueWith((t) => {
		            if (t.Status == TaskStatus.RanToCompletion) {
                        resolve(t.Result);
                    }
		            else {
                        reject(t.Exception);
                    }
	            });
            }));
        }

        public static dynamic ToStringPromise(this Task<string> task) {
            return ((ScriptObject)ScriptEngine.Current.Script.Promise).Invoke(true, (Executor)((resolve, reject) => {
	            task.ContinueWith((t) => {
		            if (t.Status == TaskStatus.RanToCompletion) {
                        resolve(t.Result);
                    }
		            else {
                        reject(t.Exception);
                    }
	            });
            }));
        }
    }
}
