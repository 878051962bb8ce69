/*
 * Runs groups of tasks in fixed-size batches with progress reporting, and retries async calls that
 * throw listed exception types, waiting a growing delay between attempts. AddTask or AddTaskAsync
 * wraps each task in RunAndCount, which awaits the task, counts it and any failure, and calls the
 * reporter. Each wrapper goes into a shared AsyncCollection, and _Total rises. RunAll then takes
 * the wrappers not yet taken and awaits them MaxConcurrency at a time. RetryInvoker repeats a call
 * until it succeeds, throws an unlisted exception type or runs out of retries, sleeping through
 * RetryOptions.Sleep between attempts.
 */
using pelnevio.Common.Logging;
using Microsoft.VisualBasic.CompilerServices;
using NLog;
using Nito.AsyncEx;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public class BulkTaskExecuter : BulkTaskExecuterBase<Task>
    {
        public BulkTaskExecuter() : this(null)
        {
        }

        public BulkTaskExecuter(BulkTaskExecuter.ReportProgressDelegate Reporter) : base(Reporter)
        {
        }

        /// <summary>
        /// Exceptions from t are swallowed, so a faulted task still counts toward _Count and also
        /// raises _Failed. The reporter then gets a run total that includes failures, and a null
        /// result. An exception thrown by the reporter itself faults this wrapper and surfaces from
        /// the WhenAll in RunAll.
        /// </summary>
        protected override async Task RunAndCount(Task t)
        {
            try
            {
                await t;
            }
            catch (Exception ex)
            {
                CountFail();
            }

            CountTask();
            if (_Reporter is object)
                _Reporter(_Count, _Failed, _Total, null);
        }
    }

    public class BulkTaskExecuter<TReturnValue> : BulkTaskExecuterBase<Task<TReturnValue>>
    {
        public BulkTaskExecuter() : this(null)
        {
        }

        public BulkTaskExecuter(BulkTaskExecuter<TReturnValue>.ReportProgressDelegate Reporter) : base(Reporter)
        {
        }

        /// <summary>
        /// Works like the non-generic wrapper but passes the awaited value to the reporter; a
        /// failed task reports default(TReturnValue), for example 0 for int.
        /// </summary>
        protected override async Task RunAndCount(Task<TReturnValue> t)
        {
            TReturnValue retval = default;
            try
            {
                retval = await t;
            }
            catch (Exception ex)
            {
                CountFail();
            }

            CountTask();
            if (_Reporter is object)
                _Reporter(_Count, _Failed, _Total, retval);
        }
    }

    /// <summary>
    /// Retry method for async methods
    /// </summary>
    public class RetryInvoker
    {
        private RetryOptions _Options;

        public RetryInvoker(RetryInvoker.RetryOptions options)
        {
            Options = options;
        }

        public RetryInvoker.RetryOptions Options
        {
            get
            {
                return _Options;
            }

            set
            {
                _Options = value;
            }
        }

        #region Async with options & return values -- (Start Here)
        // Action, no return value
        public static async Task InvokeAsyncActionWithRetry(Func<Task> action, RetryOptions options)
        {
            int invokes = 0;
            while (true)
            {
                // Only exceptions whose exact runtime type is in RetryOnExceptions are retried.
                // Contains compares Type objects, so a subclass of a listed type does not match,
                // and a null list means nothing is retried.
                try
                {
                    await action();
                    break;
                }
                catch (Exception ex) when (options.RetryOnExceptions is object && options.RetryOnExceptions.Contains(ex.GetType()))
                {
                    // invokes counts retries already made, so the call can run MaxInvokes + 1
                    // times: with the default 5, failures at invokes 0 through 4 are retried and
                    // the sixth failure is rethrown.
                    if (invokes >= options.MaxInvokes)
                        throw;

                    Debug.WriteLine($"InvokeAsyncActionWithRetry - Exception Occurred! Retry: {invokes}");
                    // The callback gets the retry number before the increment, so the first retry
                    // reports 0.
                    if (options.RetryCallback is object)
                        options.RetryCallback(invokes);

                    invokes += 1;
                    // invokes is at least 1 here, so Sleep always waits.
                    await options.Sleep(invokes);
                }
                catch
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Reads the instance Options at call time, so replacing Options affects every later call.
        /// </summary>
        public async Task InvokeAsyncActionWithRetry(Func<Task> action)
        {
            await InvokeAsyncActionWithRetry(action, Options);
        }

        // Action, has param, no return value
        public static async Task InvokeAsyncActionWithRetry<TParam>(Func<TParam, Task> action, TParam param, RetryOptions options)
        {
            // Same retry loop as the parameterless version, with the same param passed to every
            // attempt.
            int invokes = 0;
            while (true)
            {
                try
                {
                    await action(param);
                    break;
                }
                catch (Exception ex) when (options.RetryOnExceptions is object && options.RetryOnExceptions.Contains(ex.GetType()))
                {
                    if (invokes >= options.MaxInvokes)
                        throw;

                    Debug.WriteLine($"InvokeAsyncActionWithRetry - Exception Occurred! Retry: {invokes}");
                    options.RetryCallback?.Invoke(invokes);

                    invokes += 1;
                    await options.Sleep(invokes);
                }
                catch
                {
                    throw;
                }
            }
        }

        public async Task InvokeAsyncActionWithRetry<TParam>(Func<TParam, Task> action, TParam param)
        {
            await InvokeAsyncActionWithRetry<TParam>(action, param, Options);
        }

        // func, no params, has return
        public static async Task<TResult> InvokeAsyncFunctionWithRetry<TResult>(Func<Task<TResult>> action, RetryInvoker.RetryOptions options)
        {
            // The first successful result is returned; otherwise the loop ends only by a rethrow.
            int invokes = 0;
            while (true)
            {
                try
                {
                    return await action();
                }
                catch (Exception ex) when (options.RetryOnExceptions is object && options.RetryOnExceptions.Contains(ex.GetType()))
                {
                    if (invokes >= options.MaxInvokes)
                        throw;

                    Debug.WriteLine($"InvokeAsyncFunctionWithRetry - Exception Occurred! Retry: {invokes}");
                    options.RetryCallback?.Invoke(invokes);

                    invokes += 1;
                    await options.Sleep(invokes);
                }
                // throw our exceptions up, bypass retry
                catch
                {
                    throw;
                }
            }
        }

        public async Task<TResult> InvokeAsyncFunctionWithRetry<TResult>(Func<Task<TResult>> action)
        {
            return await InvokeAsyncFunctionWithRetry<TResult>(action, Options);
        }
        #endregion


        public class RetryOptions
        {
            public string Token;
            public int MaxInvokes;
            /// <summary>
            /// Multiplier that stretches the delay on each retry; 0 keeps every wait equal to
            /// RetryDelay.
            /// </summary>
            public int BackoffInterval;
            public TimeSpan RetryDelay;
            public Action<int> RetryCallback;
            public IEnumerable<Type> RetryOnExceptions;

            public RetryOptions()
            {
                MaxInvokes = 5;
                BackoffInterval = 0;
                RetryDelay = TimeSpan.FromSeconds(2);
            }

            public async Task Sleep(int invoke)
            {
                if (invoke > 0)
                {
                    // The wait is RetryDelay times (BackoffInterval * invoke + 1). With RetryDelay
                    // 2 s and BackoffInterval 1, retry 3 waits 2000 * 4 = 8000 ms. The checked
                    // arithmetic throws OverflowException instead of wrapping.
                    int multiple = checked(BackoffInterval * invoke + 1);
                    await Task.Delay(checked((int)Math.Round(RetryDelay.TotalMilliseconds) * multiple));
                }
            }
        }
    }

    public abstract class BulkTaskExecuterBase
    {
        protected static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());
        /// <summary>
        /// run includes failed tasks; result is null for plain tasks and the awaited value for
        /// typed ones.
        /// </summary>
        public delegate void ReportProgressDelegate(int run, int failed, int total, object result);
        protected int _Count;
        protected int _Failed;
        protected int _Total;
        protected ReportProgressDelegate _Reporter;

        private AsyncCollection<Task> _Tasks;
        private int _MaxConcurrency;
        /// <summary>
        /// Number of wrappers RunAll has removed from Tasks, summed over all runs.
        /// </summary>
        private int _Taken;

        public BulkTaskExecuterBase(ReportProgressDelegate Reporter)
        {
            MaxConcurrency = 20;
            _Reporter = Reporter;
        }

        protected AsyncCollection<Task> Tasks
        {
            get
            {
                if (_Tasks is null)
                {
                    _Tasks = new AsyncCollection<Task>();
                }

                return _Tasks;
            }
        }

        public int Count
        {
            get
            {
                return _Count;
            }
        }

        public int TotalCount
        {
            get
            {
                return _Total;
            }
        }

        protected void CountFail()
        {
            Interlocked.Add(ref _Failed, 1);
        }

        protected void CountTask()
        {
            Interlocked.Add(ref _Count, 1);
        }

        public int MaxConcurrency
        {
            get
            {
                return _MaxConcurrency;
            }
            set
            {
                _MaxConcurrency = value;
            }
        }

        public async Task RunAll()
        {
            // Throws only if nothing was ever added, since _Total is never reset.
            if (_Total == 0)
            {
                throw new ArgumentException("No Tasks added");
            }

            // Only the run counters are reset. _Total keeps growing across adds and _Taken counts
            // what earlier runs took, so a second RunAll takes only the tasks added since.
            _Count = 0;
            _Failed = 0;

            var taskBuffer = new List<Task>();
            using (var cts = new CancellationTokenSource())
            {
                // Waits until a wrapper is in the collection; the token is never cancelled, so
                // this returns false only if the collection has been marked complete and is empty.
                if (await Tasks.OutputAvailableAsync(cts.Token))
                {
                    // Takes exactly the wrappers added since the last run. For example, 45 added
                    // with MaxConcurrency 20 gives batches of 20 and 20 inside the loop, and the
                    // remaining 5 are awaited after it.
                    var total = _Total - _Taken;
                    for (int i = 1, loopTo = total; i <= loopTo; i++)
                    {
                        Task t = await Tasks.TakeAsync();
                        _Taken += 1;
                        // A null taken from the collection still counts in _Taken but is not
                        // awaited.
                        if (t != null)
                            taskBuffer.Add(t);

                        // The wrappers started running when they were added, so this limit sets
                        // how many are awaited together. A MaxConcurrency of 0 or less awaits each
                        // wrapper on its own.
                        if (taskBuffer.Count >= MaxConcurrency)
                        {
                            await BulkExecute(taskBuffer);
                            taskBuffer.Clear();
                        }
                    }
                }
            }

            if (taskBuffer.Count > 0)
            {
                await BulkExecute(taskBuffer);
            }
        }

        private async Task BulkExecute(List<Task> tasks)
        {
            await Task.WhenAll(tasks);
        }
    }

    public abstract class BulkTaskExecuterBase<TaskType> : BulkTaskExecuterBase
    {
        protected abstract Task RunAndCount(TaskType t);

        public BulkTaskExecuterBase(ReportProgressDelegate Reporter) : base(Reporter)
        {
        }

        /// <summary>
        /// RunAndCount is called here, so the wrapper starts awaiting t right away. _Total is
        /// raised only after the add, and RunAll uses it to decide how many wrappers to take.
        /// </summary>
        public void AddTask(TaskType t)
        {
            Tasks.Add(RunAndCount(t));
            Interlocked.Add(ref _Total, 1);
        }

        public async Task AddTaskAsync(TaskType t)
        {
            // Same as AddTask, but awaits the add before counting.
            await Tasks.AddAsync(RunAndCount(t));
            Interlocked.Add(ref _Total, 1);
        }
    }
}
