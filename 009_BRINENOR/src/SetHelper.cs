/*
 * AsReadOnly extension wraps an ISet in a ReadOnlySet and returns the wrapper.
 */
using System.Collections.Generic;

namespace BRINENOR
{
    public static class SetHelper
    {
        public static ReadOnlySet<T> AsReadOnly<T>(this ISet<T> @this)
        {
            return new ReadOnlySet<T>(@this);
        }
    }
}
