/*
 * Runs an Action and reports failure as a value instead of a throw. Result is true on success; on
 * failure it is false and Exception holds the caught exception. The generic TryNow also wraps the
 * failure in a new exception of type T. It sends that exception through an MvvmLight messenger and
 * logs the original, and IsSuccess returns only the flag.
 */
using System;
using System.Runtime.CompilerServices;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    public class ExceptionWrapperBase
    {
        public Exception Exception;
    }

    public class ExceptionWrapper<T> : ExceptionWrapperBase
    {
        public T Result;
    }

    public class BooleanExceptionWrapper: ExceptionWrapper<bool>
    {
        /// <summary>
        /// When left null, GetMessenger falls back to Messenger.Default.
        /// </summary>
        public static GalaSoft.MvvmLight.Messaging.IMessenger ExceptionMessenger;
        private static LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        private static GalaSoft.MvvmLight.Messaging.IMessenger GetMessenger()
        {
            if (ExceptionMessenger == null)
            {
                return GalaSoft.MvvmLight.Messaging.Messenger.Default;
            }
            else
            {
                return ExceptionMessenger;
            }
        }

        private BooleanExceptionWrapper()
        {
            Result = true;
        }

        private BooleanExceptionWrapper(Exception ex)
        {
            Result = false;
            this.Exception = ex;
        }

        public static BooleanExceptionWrapper TryNow(Action action)
        {
            try
            {
                action.Invoke();
            }
            catch (Exception ex)
            {
                return new BooleanExceptionWrapper(ex);
            }
            return new BooleanExceptionWrapper();
        }

        public static BooleanExceptionWrapper TryNow<T>(Action action, string errorMessage = "", object token = null) where T:Exception
        {
            var ret = BooleanExceptionWrapper.TryNow(action);

            // An empty message is replaced by the caught exception's own message.
            if(string.IsNullOrEmpty(errorMessage) && !ret.Result)
            {
                errorMessage = ret.Exception.Message;
            }

            if(!ret.Result)
            {
                try
                {
                    // T needs a public constructor taking a string and an inner exception; if it
                    // is missing, or sending fails, the catch logs that and the wrapper is still
                    // returned.
                    T new_ex = (T)Activator.CreateInstance(typeof(T), errorMessage, ret.Exception);
                    if (token == null)
                    {
                        GetMessenger().Send(new_ex);
                    }
                    else
                    {
                        // With a token, only recipients registered under that token receive the
                        // message.
                        GetMessenger().Send(new_ex, token);
                    }
                }
                catch(Exception e)
                {
                    log.Error(e, "while Handling Exception");
                }
                finally
                {
                    // The original exception is logged whether or not the message was sent.
                    log.Error(ret.Exception, ret.Exception.Message);
                }
            }

            return ret;
        }

        public static bool IsSuccess<T>(Action action, string errorMessage = "", object token = null) where T:Exception
        {
            return TryNow<T>(action, errorMessage, token).Result;
        }
    }
}
