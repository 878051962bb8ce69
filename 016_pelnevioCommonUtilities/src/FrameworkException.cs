/*
 * Base exception of the framework, with three subclasses that only forward their constructors.
 * Every instance logs itself through a class logger as it is built. It also has a unique key and a
 * full text, each made on first read and then kept. NoException is one shared instance, reachable
 * from FrameworkException.NoException.
 */
using System;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    using Common.Utilities.Interfaces;
    public class FrameworkException : Exception, IUniqueModel
    {
        private static LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        private string _UniqueModelKey;
        /// <summary>
        /// Constructors set the field to an empty string, so the first read stores a new GUID
        /// string and later reads return that same key.
        /// </summary>
        public string UniqueModelKey
        {
            get
            {
                if (_UniqueModelKey == "")
                {
                    _UniqueModelKey = Guid.NewGuid().ToString();
                }
                return _UniqueModelKey;
            }
        }
        /// <summary>
        /// No constructor here sets this, so it stays 0 unless assigned.
        /// </summary>
        public int ErrorCode;
        public static NoException NoException
            {
            get
            {
                return NoException.Instance;
            }
        }
        /// <summary>
        /// The first read stores ToString(), which has the message, inner exceptions and any stack
        /// trace present then; reading it before the throw keeps text without the trace.
        /// </summary>
        public string FullMessageStack
        {
            get
            {
                if (_FullMessageStack == "")
                {
                    _FullMessageStack = ToString();
                }

                return _FullMessageStack;
            }
        }
        private string _FullMessageStack;

        /// <summary>
        /// Any logging failure is swallowed, so building an exception never fails because of the
        /// logger.
        /// </summary>
        private void LogThisError()
        {
            try
            {
                log.Error(this, this.Message);
            }
            catch (Exception)
            {
            }
        }

        public FrameworkException() : base("No Exception Message provided")
        {
            _UniqueModelKey = "";
            _FullMessageStack = "";
            // Logging runs in the constructor, so each instance is logged when created, even if it
            // is never thrown.
            this.LogThisError();
        }

        public FrameworkException(string message) : base (message)
        {
            _UniqueModelKey = "";
            _FullMessageStack = "";
            this.LogThisError();
        }

        public FrameworkException(string message, Exception innerException) : base(message, innerException)
        {
            _UniqueModelKey = "";
            _FullMessageStack = "";
            this.LogThisError();
        }
    }

    public class NoException : FrameworkException
    {
        public NoException() : base("No Exception")
        {
        }

        private static NoException _Instance;
        /// <summary>
        /// Made on first read and reused afterwards, so its creation is logged once.
        /// </summary>
        public static NoException Instance
        {
            get
            {
                if (_Instance == null)
                {
                    _Instance = new NoException();
                }
                return _Instance;
            }
        }
    }

    /// <summary>
    /// These subclasses add nothing but their type, and keep the base logging and keys.
    /// </summary>
    public class SecurityException : FrameworkException
    {
        public SecurityException() : base()
        { }

        public SecurityException(string message) : base (message)
        {

        }

        public SecurityException(string message, Exception innerException) : base (message, innerException)
        {

        }
    }

    public class UtilityException : FrameworkException
    {
        public UtilityException() : base()
        { }

        public UtilityException(string message) : base(message)
        {

        }

        public UtilityException(string message, Exception innerException) : base(message, innerException)
        {

        }
    }

    public class WebServiceException : FrameworkException
    {
        public WebServiceException() : base()
        { }

        public WebServiceException(string message) : base(message)
        {

        }

        public WebServiceException(string message, Exception innerException) : base(message, innerException)
        {

        }
    }
}
