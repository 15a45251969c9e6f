using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BRINENOR.CALRAREN
{
    public enum ConcurrentDictionaryViewChangeAction
    {
        Add,
        Remove,
        Reset,
        Replace
    }

    public class ConcurrentDictionaryViewChangedEventArgs : EventArgs
    {
        public ConcurrentDictionaryViewChangedEventArgs(ConcurrentDictionaryViewChangeAction action, object value, object oldValue)
        {
            Action = action;
            Value = value;
            OldValue = oldValue;
        }

        public ConcurrentDictionaryViewChangeAction Action { get; private set; }

        /// <summary>
        /// The added or removed value, or the new one of a replace.
        /// </summary>
        public object Value { get; private set; }

        /// <summary>
        /// The replaced value; null for the other actions.
        /// </summary>
        public object OldValue { get; private set; }
    }

    /// <summary>
    /// A thread-safe dictionary that tells its watchers of every change. A factory runs at most
    /// once per added key, under the dictionary's lock, and the change is raised after the lock is
    /// released. Enumeration walks a snapshot.
    /// </summary>
    public class ConcurrentDictionaryView<TKey, TValue> : IEnumerable<KeyValuePair<TKey, TValue>>
    {
        private readonly Dictionary<TKey, TValue> _items = new Dictionary<TKey, TValue>();
        private readonly object _mutex = new object();

        public event EventHandler<ConcurrentDictionaryViewChangedEventArgs> CollectionChanged;

        public int Count
        {
            get { lock (_mutex) return _items.Count; }
        }

        public bool ContainsKey(TKey key)
        {
            lock (_mutex) return _items.ContainsKey(key);
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            lock (_mutex) return _items.TryGetValue(key, out value);
        }

        public TValue GetOrAdd(TKey key, Func<TKey, TValue> valueFactory)
        {
            TValue value;
            lock (_mutex)
            {
                if (_items.TryGetValue(key, out value))
                    return value;
                value = valueFactory(key);
                _items.Add(key, value);
            }
            OnCollectionChanged(ConcurrentDictionaryViewChangeAction.Add, value, null);
            return value;
        }

        public TValue AddOrUpdate(TKey key, Func<TKey, TValue> addValueFactory, Func<TKey, TValue, TValue> updateValueFactory)
        {
            TValue value, oldValue;
            bool existed;
            lock (_mutex)
            {
                existed = _items.TryGetValue(key, out oldValue);
                value = existed ? updateValueFactory(key, oldValue) : addValueFactory(key);
                _items[key] = value;
            }
            if (!existed)
                OnCollectionChanged(ConcurrentDictionaryViewChangeAction.Add, value, null);
            else if (!EqualityComparer<TValue>.Default.Equals(value, oldValue))
                OnCollectionChanged(ConcurrentDictionaryViewChangeAction.Replace, value, oldValue);
            return value;
        }

        public bool TryRemove(TKey key, out TValue value)
        {
            lock (_mutex)
            {
                if (!_items.TryGetValue(key, out value))
                    return false;
                _items.Remove(key);
            }
            OnCollectionChanged(ConcurrentDictionaryViewChangeAction.Remove, value, null);
            return true;
        }

        public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
        {
            List<KeyValuePair<TKey, TValue>> snapshot;
            lock (_mutex)
                snapshot = _items.ToList();
            return snapshot.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        private void OnCollectionChanged(ConcurrentDictionaryViewChangeAction action, object value, object oldValue)
        {
            var handler = CollectionChanged;
            if (handler != null)
                handler(this, new ConcurrentDictionaryViewChangedEventArgs(action, value, oldValue));
        }
    }
}
