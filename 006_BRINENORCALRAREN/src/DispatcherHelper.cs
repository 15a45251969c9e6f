using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Threading;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// The dispatcher calls that run the adapters' threads. Mono's WindowsBase lacks some of them
    /// (DispatcherSynchronizationContext, BeginInvokeShutdown, Invoke(Delegate, object[])); there
    /// the same is done through BeginInvoke(DispatcherPriority, Delegate, object), which it has.
    /// </summary>
    internal static class DispatcherHelper
    {
        public static SynchronizationContext CreateContext(Dispatcher dispatcher)
        {
            try { return new DispatcherSynchronizationContext(dispatcher); }
            catch (NotImplementedException) { return new PostingContext(dispatcher); }
        }

        public static void BeginShutdown(Dispatcher dispatcher)
        {
            try { dispatcher.BeginInvokeShutdown(DispatcherPriority.Normal); }
            catch (NotImplementedException) { dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(dispatcher.InvokeShutdown)); }
        }

        public static object Invoke(Dispatcher dispatcher, Delegate method, params object[] args)
        {
            try { return InvokeOnDispatcher(dispatcher, method, args); }
            catch (Exception x) when (x is NotImplementedException || x is MissingMethodException)
            {
                return Send(dispatcher, () => method.DynamicInvoke(args));
            }
        }

        // Apart, so that Mono reports the missing overload when this is compiled, inside the try.
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static object InvokeOnDispatcher(Dispatcher dispatcher, Delegate method, object[] args)
        {
            return dispatcher.Invoke(method, args);
        }

        private static object Send(Dispatcher dispatcher, Func<object> func)
        {
            if (dispatcher.CheckAccess())
                return func();
            object result = null;
            Exception error = null;
            using (var done = new ManualResetEvent(false))
            {
                dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                {
                    try { result = func(); }
                    catch (Exception x) { error = x is TargetInvocationException && x.InnerException != null ? x.InnerException : x; }
                    finally { done.Set(); }
                }));
                done.WaitOne();
            }
            if (error != null)
                ExceptionDispatchInfo.Capture(error).Throw();
            return result;
        }

        private sealed class PostingContext : SynchronizationContext
        {
            private readonly Dispatcher _dispatcher;

            public PostingContext(Dispatcher dispatcher) { _dispatcher = dispatcher; }

            public override void Post(SendOrPostCallback d, object state) { _dispatcher.BeginInvoke(DispatcherPriority.Normal, d, state); }

            public override void Send(SendOrPostCallback d, object state) { DispatcherHelper.Send(_dispatcher, () => { d(state); return null; }); }

            public override SynchronizationContext CreateCopy() { return this; }
        }
    }
}
