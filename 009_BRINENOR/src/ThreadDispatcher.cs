/*
 * Starts a named STA thread that runs a WPF dispatcher and returns a Handle that owns that
 * Dispatcher. Create blocks until the new thread has published its Dispatcher through
 * DispatcherContext, so the Handle receives the dispatcher the thread created. Disposing or
 * finalizing the Handle passes the dispatcher to DispatcherHelper.Shutdown, and the dispatcher's
 * ShutdownFinished event clears the Handle's reference.
 */
using System;
using System.Threading;
using System.Windows.Threading;

namespace BRINENOR
{
    public static class ThreadDispatcher
    {
        public static Handle Create(String threadName, ThreadPriority threadPriority, Boolean backgroundThread = false)
        {
            return new Handle(new DispatcherContext(threadName, threadPriority, backgroundThread).Dispatcher);
        }

        public static Handle Create(String threadName, Boolean backgroundThread = false)
        {
            return Create(threadName, ThreadPriority.Normal, backgroundThread);
        }

        public sealed class Handle : IDisposable
        {
            private Dispatcher _dispatcher;

            public Dispatcher Dispatcher { get { return _dispatcher; } }

            public Handle(Dispatcher dispatcher)
            {
                _dispatcher = dispatcher;
                // The handler holds the Handle only weakly, so the dispatcher's event does not
                // keep an undisposed Handle reachable and its finalizer can still run.
                WeakReference weakSelf = new WeakReference(this);
                _dispatcher.ShutdownFinished += (sender, e) =>
                {
                    Handle self = weakSelf.Target as Handle;
                    if (self != null) self._dispatcher_ShutdownFinished(sender, e);
                };
            }

            private void _dispatcher_ShutdownFinished(Object sender, EventArgs e)
            {
                _dispatcher = null;
            }

            ~Handle()
            {
                Dispose(false);
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            private void Dispose(Boolean disposing)
            {
                // The reference is null once shutdown has been requested here or ShutdownFinished
                // has fired, which turns repeated disposal into a no-op.
                if (_dispatcher == null) return;
                DispatcherHelper.Shutdown(_dispatcher);
                _dispatcher = null;
            }
        }

        private class DispatcherContext
        {
            public Dispatcher Dispatcher;
            private readonly Object _threadStartupLock = new Object();

            public DispatcherContext(String threadName, ThreadPriority threadPriority, Boolean backgroundThread)
            {
                Thread thread = new Thread(Run)
                {
                    Name = threadName,
                    Priority = threadPriority,
                    IsBackground = backgroundThread
                };
                // The apartment state must be set before Start, and WPF objects created on this
                // thread need STA.
                thread.SetApartmentState(ApartmentState.STA);
                lock (_threadStartupLock)
                {
                    // Start runs while the lock is held and Wait releases it, so Run can take the
                    // lock and Pulse only after this thread is waiting; the pulse cannot be lost.
                    thread.Start(this);
                    Monitor.Wait(_threadStartupLock);
                }
            }

            private static void Run(Object context)
            {
                DispatcherContext dispatcherContext = (DispatcherContext)context;
                Dispatcher dispatcher;
                lock (dispatcherContext._threadStartupLock)
                {
                    // CurrentDispatcher creates the dispatcher bound to this new thread.
                    dispatcher = Dispatcher.CurrentDispatcher;
                    System.Threading.SynchronizationContext.SetSynchronizationContext(DispatcherHelper.CreateContext(dispatcher));
                    dispatcherContext.Dispatcher = dispatcher;
                    Monitor.Pulse(dispatcherContext._threadStartupLock);
                }
                // Called after the lock is released, so the waiting constructor can reacquire it
                // and return.
                DispatcherHelper.Run();
            }
        }
    }
}
