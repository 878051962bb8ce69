/*
 * Holds the state of one asynchronous script run. It carries a completion event, an error JSON
 * string, a result object and an identifier, plus a debug logging hook.
 */
using pelnevio.Common.Logging;
using NLog;
using System;

namespace Scripting {
    public class AsyncScriptHandler {
        static LogService log = new LogService(LogManager.GetCurrentClassLogger());

        AsyncManualResetEvent _Done;
        public AsyncManualResetEvent Done { get { return _Done; } }

        /// <summary>
        /// Starts as an empty JSON object, so readers get "{}" until ReportError replaces it.
        /// </summary>
        string _Error = "{}";
        public string Error { get { return _Error; } }
        public object Result { get; set; }

        string _Id;
        public string Id { 
            get {
                // The GUID is created on first read and then stays fixed unless the setter
                // replaces it.
                if (_Id == null) {
                    _Id = Guid.NewGuid().ToString();
                }

                return _Id;
            }
            set {
                _Id = value;
            } 
        }

        public AsyncScriptHandler() {
            _Done = new AsyncManualResetEvent();
        }

        public void ReportError(string errJson) {
            _Error = errJson;
        }

        public void LogDebug(string message) {
            log.Debug(message);
        }
    }
}
