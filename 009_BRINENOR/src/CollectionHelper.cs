/*
 * Extension methods that add or remove one value only when needed and report the outcome, plus an
 * adapter that exposes a generic collection through the non-generic ICollection interface. The
 * adapter keeps a reference to the source collection and forwards Count and enumeration to it, so
 * later changes to the source show through the adapter.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace BRINENOR
{
    public static class CollectionHelper
    {
        /// <summary>
        /// Returns true only when the value was actually added. A value already present, by the
        /// collection's own Contains, leaves it unchanged and returns false. A null receiver throws
        /// NullReferenceException, just as an instance call would.
        /// </summary>
        public static bool Include<T>(this ICollection<T> @this, T value)
        {
            if(@this == null)
            {
                throw new NullReferenceException();
            }

            if(@this.Contains(value))
            {
                return false;
            }

            @this.Add(value);

            return true;
        }

        /// <summary>
        /// Returns true when the value is absent afterwards. A value that is already missing gives
        /// true without calling Remove; otherwise the result is whatever Remove returns.
        /// </summary>
        public static bool Exclude<T>(this ICollection<T> @this, T value)
        {
            if(@this == null)
            {
                throw new NullReferenceException();
            }

            if(!@this.Contains(value))
            {
                return true;
            }

            return @this.Remove(value);
        }

        public static ICollection ToICollection<T>(this ICollection<T> @this)
        {
            return new Collection<T>(@this);
        }

        private class Collection<T> : ICollection
        {
            private ICollection<T> _backing;

            public Collection(ICollection<T> backing)
            {
                _backing = backing;
            }

            /// <summary>
            /// Copies in enumeration order. ran starts at -1 so that the pre-increment gives
            /// offsets 0, 1, 2 and so on; for example, index 3 with three items fills slots 3, 4
            /// and 5.
            /// </summary>
            public void CopyTo(Array array, int index)
            {
                int ran = -1;

                foreach(var t in _backing)
                {
                    array.SetValue(t, index + (++ran));
                }
            }

            public int Count
            {
                get
                {
                    return _backing.Count;
                }
            }

            public bool IsSynchronized
            {
                get
                {
                    return false;
                }
            }

            public object SyncRoot
            {
                get
                {
                    return null;
                }
            }

            public IEnumerator GetEnumerator()
            {
                return _backing.GetEnumerator();
            }
        }
    }
}
