using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace BRINENOR
{
    /// <summary>
    /// Compares by identity and ignores any Equals or GetHashCode overrides on T, and nulls compare
    /// equal to each other.
    /// </summary>
    public class ReferenceEqualityComparer<T> : IEqualityComparer<T> where T:class
    {
        public bool Equals(T x, T y) {
            return Object.ReferenceEquals(x, y);     // http://codereview.stackexchange.com/q/14190/7833
        }
        public int GetHashCode(T obj) {
            // The identity hash stays stable for the object's lifetime even though the GC moves
            // objects.
            return RuntimeHelpers.GetHashCode(obj);  // not actually the memory *address* [compaction would change it] but close
        }
    }
}
