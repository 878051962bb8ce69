/*
 * A string-typed async value; StaticString wraps a fixed string in a task that has already
 * completed.
 */
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public class AsyncString : NewAsyncValueBase<string>
    {
        public AsyncString(GetValueAsyncDelegate getValue) : base(getValue)
        {
        }
        public static AsyncString StaticString(string stringValue)
        {
            return new AsyncString(() => Task.FromResult(stringValue));
        }
    }
}
