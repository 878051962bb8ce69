/*
 * Sends each exception to a handler registered for its type, falling back to a default handler.
 * Register stores the handler in a TypeRegister keyed by the exception type and passes the
 * handleDerivedTypes flag along. HandleException looks the handler up by the exception's runtime
 * type and returns that handler's HandleResult.
 */
using pelnevio.Common.Utilities;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Linq.Expressions;

namespace pelnevio.Common.Utilities
{
    public class ErrorHandlingService
    {
        private TypeRegister<IExceptionHandler> _Register;
        private IExceptionHandler _DefaultHandler;

        public ErrorHandlingService(IExceptionHandler defaultHandler)
        {
            _Register = new TypeRegister<IExceptionHandler>();
            _DefaultHandler = defaultHandler;
        }

        public enum HandleResult
        {
            Retry,
            Resume,
            Quit,
            FailFast
        }

        public interface IExceptionHandler
        {
            HandleResult Handle(Exception ex);
        }

        /// <summary>
        /// The generic interface still inherits Handle(Exception), and that non-generic overload is
        /// the one HandleException calls.
        /// </summary>
        public interface IExceptionHandler<T> : IExceptionHandler where T : Exception
        {
            HandleResult Handle(T ex);
        }

        public void Register<T>(IExceptionHandler<T> handler, bool handleDerivedTypes = false) where T : Exception
        {
            _Register.Register(typeof(T), handler, handleDerivedTypes);
        }

        public HandleResult HandleException(Exception ex)
        {
            // The lookup uses the exception's runtime type, not the static type of the variable.
            var handler = _Register.GetValue(ex.GetType());
            // When no handler matches, the default handler decides; if the default handler is
            // null, that call throws.
            if (handler != null)
                return handler.Handle(ex);
            else
                return _DefaultHandler.Handle(ex);
        }
    }

}
