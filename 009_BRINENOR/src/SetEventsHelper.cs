/*
 * PipeTo builds a SetViewPipe from an event source and an action target. A null source throws
 * NullReferenceException, as an instance call on null would; null actions throw
 * ArgumentNullException.
 */
using System;

namespace BRINENOR
{
    public static class SetEventsHelper
    {
        public static SetViewPipe<T> PipeTo<T>(this ISetEvents<T> @this, ISetActions<T> actions)
        {
            if (@this == null) throw new NullReferenceException();
            if (actions == null) throw new ArgumentNullException("actions");
            return new SetViewPipe<T>(@this, actions);
        }
    }
}
