// Stand-in for the Nito.Async library's GenericSynchronizingObject, which no package registry
// serves: an ISynchronizeInvoke over the SynchronizationContext of the thread that creates it.
// Only the members that the program calls are here.
using System;
using System.ComponentModel;
using System.Reflection;
using System.Threading;

namespace Nito.Async
{
    public sealed class GenericSynchronizingObject : ISynchronizeInvoke
    {
        /// <summary>
        /// What becomes of an exception thrown by a delegate that was queued with BeginInvoke.
        /// </summary>
        public enum AsyncExceptionAction
        {
            /// <summary>The exception is dropped.</summary>
            Discard,
            /// <summary>The exception is kept and thrown again by EndInvoke.</summary>
            Rethrow,
            /// <summary>The exception is thrown at once, on the thread that runs the delegate.</summary>
            ThrowImmediately,
            Exception = Rethrow,
        }

        private readonly SynchronizationContext _context;
        private readonly int _threadId;
        private readonly AsyncExceptionAction _exceptionAction;

        public GenericSynchronizingObject(AsyncExceptionAction exceptionAction)
        {
            _context = SynchronizationContext.Current ?? new SynchronizationContext();
            _threadId = Thread.CurrentThread.ManagedThreadId;
            _exceptionAction = exceptionAction;
        }

        public bool InvokeRequired
        {
            get { return Thread.CurrentThread.ManagedThreadId != _threadId; }
        }

        public IAsyncResult BeginInvoke(Delegate method, object[] args)
        {
            var result = new AsyncResult();
            _context.Post(_ =>
            {
                try
                {
                    result.Value = Run(method, args);
                }
                catch (Exception exception)
                {
                    if (_exceptionAction == AsyncExceptionAction.ThrowImmediately)
                    {
                        result.Complete();
                        throw;
                    }
                    if (_exceptionAction == AsyncExceptionAction.Rethrow)
                        result.Error = exception;
                }
                result.Complete();
            }, null);
            return result;
        }

        public object EndInvoke(IAsyncResult result)
        {
            var asyncResult = (AsyncResult)result;
            asyncResult.AsyncWaitHandle.WaitOne();
            if (asyncResult.Error != null)
                throw asyncResult.Error;
            return asyncResult.Value;
        }

        public object Invoke(Delegate method, object[] args)
        {
            if (!InvokeRequired)
                return Run(method, args);

            object value = null;
            Exception error = null;
            _context.Send(_ =>
            {
                try
                {
                    value = Run(method, args);
                }
                catch (Exception exception)
                {
                    error = exception;
                }
            }, null);
            if (error != null)
                throw error;
            return value;
        }

        private static object Run(Delegate method, object[] args)
        {
            try
            {
                return method.DynamicInvoke(args);
            }
            catch (TargetInvocationException exception)
            {
                throw exception.InnerException;
            }
        }

        private sealed class AsyncResult : IAsyncResult
        {
            private readonly ManualResetEvent _done = new ManualResetEvent(false);

            public object Value;
            public Exception Error;

            public void Complete()
            {
                _done.Set();
            }

            public object AsyncState { get { return null; } }
            public WaitHandle AsyncWaitHandle { get { return _done; } }
            public bool CompletedSynchronously { get { return false; } }
            public bool IsCompleted { get { return _done.WaitOne(0); } }
        }
    }
}
