/*
 * A read-only collection holding exactly one item, usable as both a list and a set. All members
 * are explicit interface implementations, so it is used through IList<T>, ICollection<T> or
 * ISet<T>, and every mutator throws NotSupportedException. Equality checks use object.Equals and
 * the default comparer of Enumerable.Contains.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BRINENOR
{
    public struct SingleElement<T>
        : IList<T>
        , ISet<T>
    {
        private readonly T _item;

        public SingleElement(T item)
        {
            _item = item;
        }

        int IList<T>.IndexOf(T item)
        {
            if (!object.Equals(_item, item))
                return -1;

            return 0;
        }

        T IList<T>.this[int index]
        {
            get
            {
                if (index != 0)
                    throw new System.ArgumentOutOfRangeException();

                return _item;
            }
            set
            {
                throw new System.NotSupportedException();
            }
        }

        bool ICollection<T>.Contains(T item)
        {
            return Equals(_item, item);
        }

        void ICollection<T>.CopyTo(T[] array, int arrayIndex)
        {
            // Writes the single item at arrayIndex, so the array must have room at that slot.
            array[arrayIndex] = _item;
        }

        int ICollection<T>.Count
        {
            get
            {
                return 1;
            }
        }

        bool ICollection<T>.IsReadOnly
        {
            get
            {
                return true;
            }
        }

        IEnumerator<T> IEnumerable<T>.GetEnumerator()
        {
            return GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        bool ISet<T>.IsProperSubsetOf(IEnumerable<T> other)
        {
            // For a proper subset, other must hold the item and at least one more element, which
            // is tested by skipping its first element. Example: item 3 and other {3, 5} gives
            // true, while other {3} gives false.
            return other.Skip(1).Any() && other.Contains(_item);
        }

        bool ISet<T>.IsProperSupersetOf(IEnumerable<T> other)
        {
            // Only the empty set is strictly smaller than a one-item set.
            return !other.Any();
        }

        bool ISet<T>.IsSubsetOf(IEnumerable<T> other)
        {
            return other.Contains(_item);
        }

        bool ISet<T>.IsSupersetOf(IEnumerable<T> other)
        {
            // Take(2) limits the enumeration. Zero elements is a subset, one element must equal
            // the item, and two or more returns false.
            var otherCount = other.Take(2).Count();

            if (otherCount == 1)
                return Equals(_item, other.First());

            return otherCount == 0;
        }

        bool ISet<T>.Overlaps(IEnumerable<T> other)
        {
            return other.Contains(_item);
        }

        bool ISet<T>.SetEquals(IEnumerable<T> other)
        {
            // The sets are equal only when other has exactly one element and that element equals
            // the item. First enumerates other again.
            if (other.Take(2).Count() != 1)
                return false;

            return Equals(_item, other.First());
        }

        void IList<T>.Insert(int index, T item)
        {
            throw new System.NotSupportedException();
        }

        void IList<T>.RemoveAt(int index)
        {
            throw new System.NotSupportedException();
        }

        void ICollection<T>.Add(T item)
        {
            throw new System.NotSupportedException();
        }

        void ICollection<T>.Clear()
        {
            throw new System.NotSupportedException();
        }

        bool ICollection<T>.Remove(T item)
        {
            throw new System.NotSupportedException();
        }

        bool ISet<T>.Add(T item)
        {
            throw new System.NotSupportedException();
        }

        void ISet<T>.ExceptWith(IEnumerable<T> other)
        {
            throw new System.NotSupportedException();
        }

        void ISet<T>.IntersectWith(IEnumerable<T> other)
        {
            throw new System.NotSupportedException();
        }

        void ISet<T>.SymmetricExceptWith(IEnumerable<T> other)
        {
            throw new System.NotSupportedException();
        }

        void ISet<T>.UnionWith(IEnumerable<T> other)
        {
            throw new System.NotSupportedException();
        }

        private IEnumerator<T> GetEnumerator()
        {
            // Iterator that yields the item once. Both GetEnumerator implementations return a
            // fresh one on each call.
            yield return _item;
        }
    }
}
