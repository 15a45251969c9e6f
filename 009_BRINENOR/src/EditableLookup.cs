/*
 * A mutable multi-map in which each key owns a grouping that wraps a list of elements in insertion
 * order, with duplicates kept. Groupings are structs, but their copies share one list, so a
 * grouping returned by the indexer or the enumerator reflects later Add and Remove calls made
 * through the lookup. Callers cannot change a grouping through its own ICollection or IList
 * members, which throw NotSupportedException. Remove drops a key once its last element goes, and
 * AddRange drops a key it created if nothing was added.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BRINENOR
{
    public sealed class EditableLookup<TKey, TElement> : ILookup<TKey, TElement>
    {
        /// <summary>
        /// Every stored grouping holds at least one element, because each path that could leave a
        /// list empty removes the key.
        /// </summary>
        private readonly Dictionary<TKey, LookupGrouping> _groups;

        public EditableLookup()
        {
            _groups = new Dictionary<TKey, LookupGrouping>();
        }

        public EditableLookup(IEqualityComparer<TKey> keyComparer)
        {
            // A null comparer falls back to the default equality for TKey.
            _groups = new Dictionary<TKey, LookupGrouping>(keyComparer ?? EqualityComparer<TKey>.Default);
        }

        #region Public

        /// <summary>
        /// True only when the key exists and has at least one element.
        /// </summary>
        public bool Contains(TKey key)
        {
            LookupGrouping grouping;

            return _groups.TryGetValue(key, out grouping) && grouping.Count > 0;
        }

        /// <summary>
        /// Elements are compared with their default equality through List.Contains.
        /// </summary>
        public bool Contains(TKey key, TElement value)
        {
            LookupGrouping grouping;

            if(!_groups.TryGetValue(key, out grouping))
            {
                return false;
            }

            return grouping.Contains(value);
        }

        public void Add(TKey key, TElement value)
        {
            LookupGrouping grouping;

            if(!_groups.TryGetValue(key, out grouping))
            {
                grouping = new LookupGrouping(key);
                _groups.Add(key, grouping);
            }

            grouping.AddInternal(value);
        }

        /// <summary>
        /// If the key is new and values yields nothing, the entry is removed again. For example,
        /// AddRange("a", new int[0]) on an empty lookup leaves Count at 0.
        /// </summary>
        public void AddRange(TKey key, IEnumerable<TElement> values)
        {
            if(values == null)
            {
                throw new ArgumentNullException("values");
            }

            LookupGrouping grouping;

            if(!_groups.TryGetValue(key, out grouping))
            {
                grouping = new LookupGrouping(key);
                _groups.Add(key, grouping);
            }

            foreach(var value in values)
            {
                grouping.AddInternal(value);
            }

            if(grouping.Count == 0)
            {
                _groups.Remove(key);
            }
        }

        /// <summary>
        /// value0 is always added, so the key always exists after this call returns.
        /// </summary>
        public void AddRange(TKey key, TElement value0, params TElement[] values)
        {
            if(values == null)
            {
                throw new ArgumentNullException("values");
            }

            LookupGrouping grouping;

            if(!_groups.TryGetValue(key, out grouping))
            {
                grouping = new LookupGrouping(key);
                _groups.Add(key, grouping);
            }

            grouping.AddInternal(value0);
            
            if(values != null)
            {
                foreach(var value in values)
                {
                    grouping.AddInternal(value);
                }
            }

            if(grouping.Count == 0)
            {
                _groups.Remove(key);
            }
        }

        /// <summary>
        /// Appends each grouping of the other lookup under the same key. Keys that already exist
        /// keep their elements, and the new ones go after them.
        /// </summary>
        public void AddRange(ILookup<TKey, TElement> lookup)
        {
            if(lookup == null)
            {
                throw new ArgumentNullException("lookup");
            }

            foreach(var grouping in lookup)
            {
                AddRange(grouping.Key, grouping);
            }
        }

        /// <summary>
        /// Drops the key together with all of its elements.
        /// </summary>
        public bool Remove(TKey key)
        {
            return _groups.Remove(key);
        }

        /// <summary>
        /// Removes only the first equal element. For example, a key holding [1, 1] keeps [1] after
        /// Remove(key, 1), while a key holding [1] is dropped entirely.
        /// </summary>
        public bool Remove(TKey key, TElement value)
        {
            LookupGrouping grouping;

            if(!_groups.TryGetValue(key, out grouping) || !grouping.RemoveInternal(value))
            {
                return false;
            }

            if(grouping.Count == 0)
            {
                _groups.Remove(key);
            }

            return true;
        }

        public void TrimExcess()
        {
            foreach(var group in _groups.Values)
            {
                group.TrimExcessInternal();
            }
        }

        /// <summary>
        /// Counts keys, not elements.
        /// </summary>
        public int Count
        {
            get
            {
                return _groups.Count;
            }
        }

        /// <summary>
        /// A missing key gives a fresh empty grouping that is not stored, so a later Add on that
        /// key goes to a different grouping, and the one returned here stays empty.
        /// </summary>
        public LookupGrouping this[TKey key]
        {
            get
            {
                LookupGrouping grouping;

                if(!_groups.TryGetValue(key, out grouping))
                {
                    return new LookupGrouping(key);
                }
                
                return grouping;
            }
        }

        #endregion

        #region ILookup

        IEnumerable<TElement> ILookup<TKey, TElement>.this[TKey key]
        {
            get
            {
                return this[key];
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Yields groupings in dictionary order. Adding a new key or removing one during
        /// enumeration makes the dictionary enumerator throw.
        /// </summary>
        public IEnumerator<IGrouping<TKey, TElement>> GetEnumerator()
        {
            foreach(var group in _groups.Values)
            {
                yield return group;
            }
        }
        #endregion

        #region LookupGrouping

        /// <summary>
        /// Both fields are set only by the key constructor. A default(LookupGrouping) has a null
        /// list, so its members throw NullReferenceException.
        /// </summary>
        public struct LookupGrouping : IGrouping<TKey, TElement>, IList<TElement>
        {
            private readonly TKey _key;
            private readonly List<TElement> _items;

            public LookupGrouping(TKey key)
            {
                _key = key;
                _items = new List<TElement>();
            }

            #region IGrouping

            public TKey Key
            {
                get
                {
                    return _key;
                }
            }

            public IEnumerator<TElement> GetEnumerator()
            {
                return _items.GetEnumerator();
            }

            IEnumerator IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }

            #endregion

            #region ICollection<TElement>

            public int Count
            {
                get
                {
                    return _items.Count;
                }
            }

            public bool Contains(TElement item)
            {
                return _items.Contains(item);
            }

            public void CopyTo(TElement[] array, int arrayIndex)
            {
                _items.CopyTo(array, arrayIndex);
            }

            void ICollection<TElement>.Clear()
            {
                throw new NotSupportedException();
            }

            /// <summary>
            /// Reports itself as read-only to match the mutators below, which throw. The lookup
            /// changes the list only through the internal methods.
            /// </summary>
            bool ICollection<TElement>.IsReadOnly
            {
                get
                {
                    return true;
                }
            }

            void ICollection<TElement>.Add(TElement item)
            {
                throw new NotSupportedException();
            }

            bool ICollection<TElement>.Remove(TElement item)
            {
                throw new NotSupportedException();
            }

            #endregion

            #region IList<TElement>

            public int IndexOf(TElement item)
            {
                return _items.IndexOf(item);
            }

            TElement IList<TElement>.this[int index]
            {
                get
                {
                    return _items[index];
                }
                set
                {
                    throw new NotSupportedException();
                }
            }

            void IList<TElement>.Insert(int index, TElement item)
            {
                throw new NotSupportedException();
            }

            void IList<TElement>.RemoveAt(int index)
            {
                throw new NotSupportedException();
            }

            #endregion

            #region Internal

            internal void TrimExcessInternal()
            {
                _items.TrimExcess();
            }

            internal void AddInternal(TElement item)
            {
                _items.Add(item);
            }

            internal bool RemoveInternal(TElement item)
            {
                return _items.Remove(item);
            }

            #endregion

            /// <summary>
            /// A get-only public indexer. The IList indexer above has a setter only because the
            /// interface requires one.
            /// </summary>
            public TElement this[int index]
            {
                get
                {
                    return _items[index];
                }
            }
        }
        #endregion
    }
}
