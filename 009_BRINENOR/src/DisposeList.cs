/*
 * Collects disposables in insertion order, keeping each one at most once, and disposes them all
 * together. The linked list keeps the order. The concurrent dictionary, keyed by Ref.Of of each
 * item, maps to that item's list node, so duplicate checks and removal need no scan. Add and
 * Remove update both structures under one lock. Dispose calls every entry in order, gathers any
 * exceptions, and rethrows them as one flattened AggregateException; the finalizer calls it if
 * Dispose never ran. Enumeration, Clear and CopyTo throw NotSupportedException.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;

namespace BRINENOR
{
    public sealed class DisposeList : IDisposable, ICollection<IDisposable>
    {
        private readonly object _collectionLock = new object();
        private bool _disposed;
        private ConcurrentDictionary<Ref<IDisposable>, LinkedListNode<IDisposable>> _disposableDict;
        private LinkedList<IDisposable> _disposableList;

        public DisposeList(IEnumerable<IDisposable> disposables)
        {
            _disposableDict = new ConcurrentDictionary<Ref<IDisposable>, LinkedListNode<IDisposable>>();
            _disposableList = new LinkedList<IDisposable>();
            foreach (var disposable in disposables) Add(disposable);
        }

        public DisposeList(params IDisposable[] disposables)
            : this((IEnumerable<IDisposable>)disposables)
        {
        }

        /// <summary>
        /// Wraps another DisposeList as a single entry, so disposing this list disposes that whole
        /// list too.
        /// </summary>
        public DisposeList(DisposeList disposableList)
            : this(new IDisposable[] { disposableList })
        {
        }

        ~DisposeList()
        {
            // Runs on the finalizer thread, so members may already have been finalized, and an
            // aggregate exception is caught here so that it cannot end the process.
            try
            {
                if (!_disposed) Dispose();
            }
            catch (AggregateException)
            {
            }
        }

        public Boolean Add(IDisposable d)
        {
            lock (_collectionLock)
            {
                // The duplicate check and the insert share the lock, so two threads adding the
                // same item cannot both succeed; a duplicate returns false and is not added twice.
                if (Contains(d)) return false;
                _disposableList.AddLast(d);
                _disposableDict.TryAdd(Ref.Of(d), _disposableList.Last);
                return true;
            }
        }

        public Boolean Contains(IDisposable d)
        {
            // Reads only the dictionary and takes no lock.
            return _disposableDict.ContainsKey(Ref.Of(d));
        }

        public Boolean Remove(IDisposable d)
        {
            lock (_collectionLock)
            {
                LinkedListNode<IDisposable> node;
                // The stored node lets LinkedList.Remove unlink the entry directly instead of
                // searching the list.
                if (!_disposableDict.TryRemove(Ref.Of(d), out node)) return false;
                _disposableList.Remove(node);
                return true;
            }
        }

        public void Dispose()
        {
            // Set first so the finalizer skips a list already disposed explicitly; this method
            // itself does not test the flag.
            _disposed = true;
            List<Exception> catchedExceptions = new List<Exception>();
            foreach (var disposable in _disposableList)
            {
                try
                {
                    disposable.Dispose();
                }
                catch (Exception e)
                {
                    // One failing entry does not stop the rest: if two of three entries throw, the
                    // third is still disposed and both exceptions go into the AggregateException.
                    catchedExceptions.Add(e);
                }
            }
            if (catchedExceptions.Count > 0) throw new AggregateException(catchedExceptions).Flatten();
        }

        #region ICollection<IDisposable> Members

        void ICollection<IDisposable>.Add(IDisposable d)
        {
            Add(d);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Clear()
        {
            throw new NotSupportedException();
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void CopyTo(IDisposable[] array, Int32 arrayIndex)
        {
            throw new NotSupportedException();
        }

        public Int32 Count
        {
            // Count comes from the dictionary, which holds one key per entry.
            get { return _disposableDict.Count; }
        }

        public Boolean IsReadOnly
        {
            get { return false; }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public IEnumerator<IDisposable> GetEnumerator()
        {
            throw new NotSupportedException();
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion
    }
}
