using System;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Adapts plain callbacks to places that expect a Task-returning function.
    /// </summary>
    public static class DelegateExtensions
    {
        /// <summary>
        /// Runs action(arg) at once and returns a finished task; an exception from the action
        /// becomes the task's fault.
        /// </summary>
        public static Task WrapInTask<T>(this Action<T> action, T arg)
        {
            try
            {
                action(arg);
                return Task.CompletedTask;
            }
            catch (Exception ex)
            {
                return Task.FromException(ex);
            }
        }
    }
}
