/*
 * Subscribes to an observable while holding the target only through a WeakReference, so the
 * subscription does not keep the target alive.
 */
using System;

namespace BRINENOR
{
    public static class IObservableHelper
    {
        public static IDisposable SubscribeWeakly<T, TTarget>(this IObservable<T> observable, TTarget target, Action<TTarget, T> onNext)
            where TTarget : class
        {
            // A delegate with a Target would capture an instance strongly inside the closure, so
            // only static methods are accepted.
            if (onNext.Target != null) throw new ArgumentException("onNext must refer to a static method otherwise the subscription will retain a strong reference to the target");
            WeakReference reference = new WeakReference(target);
            IDisposable subscription = null;
            return subscription = observable.Subscribe(
                item =>
                {
                    TTarget t = reference.Target as TTarget;
                    // Once the target has been collected, the next item ends the subscription
                    // instead of being delivered.
                    if (t == null)
                    {
                        subscription.Dispose();
                        return;
                    }
                    onNext(t, item);
                });
        }
    }
}
