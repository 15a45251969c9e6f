using System;
using System.Reflection;
using System.Threading;
using System.Windows.Threading;

namespace BRINENOR
{
    /// <summary>
    /// Dispatcher calls that Mono's WindowsBase lacks or gets wrong. There
    /// DispatcherSynchronizationContext is not implemented, Invoke does not return, Run shares one
    /// frame among all threads (so a second dispatcher thread fails), and InvokeShutdown from
    /// another thread does not wake the loop. The same is done through PushFrame and
    /// BeginInvoke(DispatcherPriority, Delegate, object), which work everywhere. Its loop also sets and
    /// clears each priority's bit in one mask under that priority queue's own lock, so work queued at
    /// one priority while the loop empties another can lose its bit and never run (a Send then waits
    /// forever); there every priority of the dispatcher gets the same queue, and so one lock, and
    /// work runs in the order it was queued. Its shutdown drops the queues and the wake-up event, so
    /// work queued afterwards from another thread (a timer's last tick) throws there; Run puts them
    /// back, and such work is never run, as on .NET.
    /// </summary>
    public static class DispatcherHelper
    {
        private static readonly FieldInfo MonoQueues = typeof(Dispatcher).GetField("priority_queues", BindingFlags.NonPublic | BindingFlags.Instance);
        private static readonly FieldInfo MonoWait = typeof(Dispatcher).GetField("wait", BindingFlags.NonPublic | BindingFlags.Instance);

        /// <summary>Runs the current thread's dispatcher until it shuts down, as Dispatcher.Run does.</summary>
        public static void Run()
        {
            var dispatcher = Dispatcher.CurrentDispatcher;
            object queues = MonoQueues?.GetValue(dispatcher), wait = MonoWait?.GetValue(dispatcher);
            Dispatcher.PushFrame(new DispatcherFrame());
            if (queues == null) return;
            MonoWait.SetValue(dispatcher, wait);
            MonoQueues.SetValue(dispatcher, queues);
        }

        /// <summary>Shuts the dispatcher down from any thread.</summary>
        public static void Shutdown(Dispatcher dispatcher)
        {
            dispatcher.BeginInvoke(DispatcherPriority.Send, new Action(dispatcher.InvokeShutdown));
        }

        /// <summary>A synchronization context that runs posted and sent work on the dispatcher's thread.</summary>
        public static SynchronizationContext CreateContext(Dispatcher dispatcher)
        {
            try { return new DispatcherSynchronizationContext(dispatcher); }
            catch (NotImplementedException)
            {
                // Called on the new dispatcher's thread before anything is queued to it.
                var queues = (object[])MonoQueues.GetValue(dispatcher);
                for (int i = 1; i < queues.Length; i++) queues[i] = queues[queues.Length - 1];
                return new PostingContext(dispatcher);
            }
        }

        /// <summary>Runs the action on the dispatcher's thread and waits until it is done.</summary>
        public static void Send(Dispatcher dispatcher, Action action)
        {
            // A dispatcher that has shut down runs nothing more, as with Dispatcher.Invoke.
            if (dispatcher.HasShutdownFinished)
                return;
            if (dispatcher.CheckAccess())
            {
                action();
                return;
            }
            Exception error = null;
            // Work still queued when the dispatcher shuts down is dropped, so its shutdown ends the
            // wait too (the event is not disposed: the shutdown may still set it after the wait).
            var done = new ManualResetEvent(false);
            EventHandler shutDown = (sender, e) => done.Set();
            dispatcher.ShutdownFinished += shutDown;
            if (!dispatcher.HasShutdownFinished)
            {
                dispatcher.BeginInvoke(DispatcherPriority.Send, new Action(() =>
                {
                    try { action(); }
                    catch (Exception x) { error = x; }
                    finally { done.Set(); }
                }));
                done.WaitOne();
            }
            dispatcher.ShutdownFinished -= shutDown;
            if (error != null) System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(error).Throw();
        }

        /// <summary>
        /// Calls the method on the dispatcher's thread and returns its result, as Dispatcher.Invoke
        /// does; an exception of the method is thrown as it is.
        /// </summary>
        public static object Invoke(Dispatcher dispatcher, Delegate method, params object[] args)
        {
            object result = null;
            Send(dispatcher, () =>
            {
                try { result = method.DynamicInvoke(args); }
                catch (System.Reflection.TargetInvocationException x) when (x.InnerException != null)
                {
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(x.InnerException).Throw();
                }
            });
            return result;
        }

        private sealed class PostingContext : SynchronizationContext
        {
            private readonly Dispatcher _dispatcher;

            public PostingContext(Dispatcher dispatcher) { _dispatcher = dispatcher; }

            public override void Post(SendOrPostCallback d, object state) { _dispatcher.BeginInvoke(DispatcherPriority.Normal, d, state); }

            public override void Send(SendOrPostCallback d, object state) { DispatcherHelper.Send(_dispatcher, () => d(state)); }

            public override SynchronizationContext CreateCopy() { return this; }
        }
    }
}
