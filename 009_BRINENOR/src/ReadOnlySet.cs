using System;
using System.Collections;
using System.Collections.Generic;

namespace BRINENOR
{
    /// <summary>
    /// A read-only view of a set: it wraps the set without copying, so it shows later changes.
    /// </summary>
    [Serializable]
    public class ReadOnlySet<T> : ISet<T>, IReadOnlyCollection<T>
    {
        private readonly ISet<T> _set;

        public ReadOnlySet(ISet<T> set)
        {
            if (set == null) throw new ArgumentNullException("set");
            _set = set;
        }

        public int Count { get { return _set.Count; } }

        public bool IsReadOnly { get { return true; } }

        public bool Contains(T item) { return _set.Contains(item); }

        public void CopyTo(T[] array, int arrayIndex) { _set.CopyTo(array, arrayIndex); }

        public IEnumerator<T> GetEnumerator() { return _set.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public bool IsProperSubsetOf(IEnumerable<T> other) { return _set.IsProperSubsetOf(other); }

        public bool IsProperSupersetOf(IEnumerable<T> other) { return _set.IsProperSupersetOf(other); }

        public bool IsSubsetOf(IEnumerable<T> other) { return _set.IsSubsetOf(other); }

        public bool IsSupersetOf(IEnumerable<T> other) { return _set.IsSupersetOf(other); }

        public bool Overlaps(IEnumerable<T> other) { return _set.Overlaps(other); }

        public bool SetEquals(IEnumerable<T> other) { return _set.SetEquals(other); }

        bool ISet<T>.Add(T item) { throw new NotSupportedException(); }

        void ICollection<T>.Add(T item) { throw new NotSupportedException(); }

        void ICollection<T>.Clear() { throw new NotSupportedException(); }

        bool ICollection<T>.Remove(T item) { throw new NotSupportedException(); }

        void ISet<T>.ExceptWith(IEnumerable<T> other) { throw new NotSupportedException(); }

        void ISet<T>.IntersectWith(IEnumerable<T> other) { throw new NotSupportedException(); }

        void ISet<T>.SymmetricExceptWith(IEnumerable<T> other) { throw new NotSupportedException(); }

        void ISet<T>.UnionWith(IEnumerable<T> other) { throw new NotSupportedException(); }
    }
}
