/*
 * Orders values in descending order by negating their own CompareTo result, so 3 comes before 1.
 */
using System;
using System.Collections.Generic;

namespace BRINENOR
{
    public sealed class ReverseComparer<T> : IComparer<T>
        where T : IComparable<T>
    {
        public int Compare(T obj1, T obj2)
        {
            return -obj1.CompareTo(obj2);
        }
    }
}
