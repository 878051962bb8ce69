/*
 * Offers an awaitable manual-reset signal built on a replaceable TaskCompletionSource: waiters
 * await its task, Set completes it, and Reset replaces it only once it has completed.
 */
using System.Threading;
using System.Threading.Tasks;

namespace Scripting
{
    public class AsyncManualResetEvent
    {
        private volatile TaskCompletionSource<bool> tcs = new TaskCompletionSource<bool>();

        public AsyncManualResetEvent()
        {

        }


        public Task WaitAsync() {
            return tcs.Task;
        }

        public void Set()
        {
            Task.Run(() => tcs.TrySetResult(true)); 
        }

        public void Reset()
        {
            while (true)
            {
                var tmp = tcs;
                // Leaves an uncompleted source in place; otherwise retries until its own swap wins
                // against concurrent Reset calls.
                if (!tmp.Task.IsCompleted || 
                    Interlocked.CompareExchange(ref tcs, new TaskCompletionSource<bool>(), tmp) == tmp)
                    return;
            }
        }
    }

}
