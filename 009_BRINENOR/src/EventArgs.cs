using System;

namespace BRINENOR
{
    /// <summary>
    /// Event data that carry one object.
    /// </summary>
    public class EventArgs<T> : EventArgs
    {
        public EventArgs(T obj)
        {
            Object = obj;
        }

        public T Object { get; private set; }
    }

    public static class EventArgsHelper
    {
        public static EventArgs<T> ToEventArgs<T>(this T @this)
        {
            return new EventArgs<T>(@this);
        }
    }
}
