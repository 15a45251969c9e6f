/*
 * Reverse extension wraps a LinkedList in a LinkedListReverseEnumerable and returns it as a
 * sequence.
 */
using System.Collections.Generic;

namespace BRINENOR
{
    public static class LinkedListHelper
    {
        public static IEnumerable<T> Reverse<T>(this LinkedList<T> @this)
        {
            return new LinkedListReverseEnumerable<T>(@this);
        }
    }
}
