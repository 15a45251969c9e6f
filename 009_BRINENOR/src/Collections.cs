/*
 * A list collection that can be shared between threads and reports each change to subscribed
 * handlers. Every mutation first takes an upgradeable read lock, enters the write lock only for
 * the list change itself, and then raises the change event. The event carries a read-only View
 * that wraps the live collection and is disposed as soon as the handlers return. Readers either
 * copy the items under a read lock or run a callback against a View while holding that lock.
 * SubscribeWith runs the initial read and attaches the handler under the same read lock, so no
 * write can happen between the two. Consumer gives callers the read and subscribe operations
 * without access to the mutating members.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading;

namespace BRINENOR
{
    /// <summary>
    /// Collection&lt;T&gt; sends Add, Insert, Remove, Clear and the indexer setter through the
    /// protected overrides below, so every public change goes through the locking and notification
    /// path.
    /// </summary>
    [Serializable]
    public sealed class ThreadSafeObservableCollection<T> : Collection<T>
    {
        // Const Fields: Nil

        // Readonly Fields
        [NonSerialized]
        private ThreadLocal<SimpleMonitor> _monitor = new ThreadLocal<SimpleMonitor>(() => new SimpleMonitor());
        /// <summary>
        /// The lock is created with the default no-recursion policy. A handler or Consume callback
        /// that changes the collection on the same thread would re-enter the lock, and that nested
        /// Enter call throws LockRecursionException.
        /// </summary>
        [NonSerialized]
        private ReaderWriterLockSlim _locker = new ReaderWriterLockSlim();
        /// <summary>
        /// The Consumer is created once per instance and handed out by value, and each copy points
        /// back at this collection.
        /// </summary>
        private readonly Consumer _consumer;

        /// <summary>
        /// Handlers are kept in a plain delegate field so that the custom event accessors can
        /// update it with Interlocked instead of a lock.
        /// </summary>
        [NonSerialized]
        private ThreadSafeObservableCollectionChangedEventHandler _collectionChanged;

        // Constructors and Destructor

        public ThreadSafeObservableCollection()
        {
            _consumer = new Consumer(this);
        }

        /// <summary>
        /// The given list is copied into a new List of the same capacity rather than wrapped, so
        /// later changes to the caller's list do not show up here. A null list reaches the base
        /// constructor as null, and Collection&lt;T&gt; rejects that with ArgumentNullException.
        /// </summary>
        public ThreadSafeObservableCollection(List<T> list)
            : base(list != null ? new List<T>(list.Count) : null)
        {
            CopyFrom(list);
            _consumer = new Consumer(this);
        }

        /// <summary>
        /// The parameterless base constructor creates an empty List, and CopyFrom then fills it in
        /// enumeration order.
        /// </summary>
        public ThreadSafeObservableCollection(IEnumerable<T> collection)
        {
            if (collection == null) throw new ArgumentNullException("collection");
            CopyFrom(collection);
            _consumer = new Consumer(this);
        }

        // Events

        public event ThreadSafeObservableCollectionChangedEventHandler CollectionChanged
        {
            // Lock-free add: it builds the combined delegate from the current value and swaps it
            // in only if the field still holds that value. If another thread changed the field
            // first, CompareExchange returns the newer delegate and the loop retries with it.
            add
            {
                ThreadSafeObservableCollectionChangedEventHandler oldHandler = _collectionChanged;
                ThreadSafeObservableCollectionChangedEventHandler newHandler;
                do
                {
                    newHandler = oldHandler;
                    oldHandler = Interlocked.CompareExchange(ref _collectionChanged, (ThreadSafeObservableCollectionChangedEventHandler)Delegate.Combine(newHandler, value), newHandler);
                } while (oldHandler != newHandler);
            }
            // Same compare-and-swap loop as add. Removing a handler that was never added leaves
            // the field as it was, so the loop ends after one pass.
            remove
            {
                ThreadSafeObservableCollectionChangedEventHandler oldHandler = _collectionChanged;
                ThreadSafeObservableCollectionChangedEventHandler newHandler;
                do
                {
                    newHandler = oldHandler;
                    oldHandler = Interlocked.CompareExchange(ref _collectionChanged, (ThreadSafeObservableCollectionChangedEventHandler)Delegate.Remove(newHandler, value), newHandler);
                } while (oldHandler != newHandler);
            }
        }

        // Properties

        public Consumer ConsumerManager
        {
            get { return _consumer; }
        }

        // Indexers: Nil

        // Methods

        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            // NonSerialized fields come back null after deserialization, so the lock and the
            // per-thread monitor are rebuilt here. _collectionChanged is not restored, so a
            // deserialized collection starts with no handlers.
            _monitor = new ThreadLocal<SimpleMonitor>(() => new SimpleMonitor());
            _locker = new ReaderWriterLockSlim();
        }

        /// <summary>
        /// Adds straight to Items and bypasses InsertItem, so no lock is taken and no event is
        /// raised. That is only done from constructors, before any handler can be attached.
        /// </summary>
        private void CopyFrom(IEnumerable<T> collection)
        {
            IList<T> items = Items;
            if (collection != null && items != null)
                foreach (T i in collection)
                    items.Add(i);
        }

        /// <summary>
        /// Public entry point for reordering, since Collection&lt;T&gt; has no move of its own.
        /// MoveItem raises a single Move event, not one Replace per shifted slot.
        /// </summary>
        public void Move(int oldIndex, int newIndex)
        {
            MoveItem(oldIndex, newIndex);
        }

        #region Protected Overrides

        /// <summary>
        /// Only one thread can hold the upgradeable lock at a time, so mutations and their
        /// notifications are serialized. Readers are blocked only while the inner write lock is
        /// held. The Reset event has no item data, so handlers must re-read the View to see the
        /// now-empty list.
        /// </summary>
        protected override void ClearItems()
        {
            // Exclusive, upgradeable read lock operation.
            using (AcquireUpgradeableReadLock())
            {
                // --- Critical Section (Locks: Exclusive Lock)

                // Get an exclusive lock to write.
                using (AcquireWriteLock())
                {
                    base.ClearItems();
                }

                // Build a View of the collection.
                using (View itemsView = new View(this))
                {
                    // Notify observers.
                    OnCollectionReset(itemsView);
                }
            }
        }

        /// <summary>
        /// The item is read before removal so the Remove event can report it. An out-of-range index
        /// throws on this read, before the write lock is taken.
        /// </summary>
        protected override void RemoveItem(int index)
        {
            // Exclusive, upgradeable read lock operation.
            using (AcquireUpgradeableReadLock())
            {
                // --- Critical Section (Locks: Exclusive Lock)

                // Retrieve the item before it is removed.
                T item = this[index];

                // Get an exclusive lock to write.
                using (AcquireWriteLock())
                {
                    // Remove the item from the collection.
                    base.RemoveItem(index);
                }

                // Build a View of the collection.
                using (View itemsView = new View(this))
                {
                    // Notify observers.
                    OnItemRemoved(itemsView, item, index);
                }
            }
        }

        /// <summary>
        /// The event reports the item together with the index it was inserted at. Handlers run
        /// after the write lock is released but while the upgradeable lock is still held.
        /// </summary>
        protected override void InsertItem(int index, T item)
        {
            // Exclusive, upgradeable read lock operation.
            using (AcquireUpgradeableReadLock())
            {
                // --- Critical Section (Locks: Exclusive Lock)

                // Get an exclusive lock to write.
                using (AcquireWriteLock())
                {
                    // Insert item into the collection.
                    base.InsertItem(index, item);
                }

                // Build a View of the collection.
                using (View itemsView = new View(this))
                {
                    // Notify observers.
                    OnItemAdded(itemsView, item, index);
                }
            }
        }

        /// <summary>
        /// Capturing the old value first lets the Replace event carry both the old and the new item
        /// at the same index.
        /// </summary>
        protected override void SetItem(int index, T item)
        {
            // Exclusive, upgradeable read lock operation.
            using (AcquireUpgradeableReadLock())
            {
                // --- Critical Section (Locks: Exclusive Lock)

                // Retrieve the item before it is replaced.
                T removedItem = this[index];

                // Get an exclusive lock to write.
                using (AcquireWriteLock())
                {
                    base.SetItem(index, item);
                }

                // Build a View of the collection.
                using (View itemsView = new View(this))
                {
                    // Notify observers.
                    OnItemReplaced(itemsView, removedItem, item, index);
                }
            }
        }

        /// <summary>
        /// Shifts the items between the two indices by one slot and then drops the moved item into
        /// place. It uses base.SetItem so that no nested locking and no per-step Replace events
        /// happen. Equal indices return early with no event. Reading this[oldIndex] rejects an
        /// out-of-range old index before anything changes.
        /// </summary>
        private void MoveItem(int oldIndex, int newIndex)
        {
            // Are changes required?
            if (oldIndex == newIndex)
                return;

            // Exclusive, upgradeable read lock operation.
            using (AcquireUpgradeableReadLock())
            {
                // --- Critical Section (Locks: Exclusive Lock)

                T movedItem = this[oldIndex];

                // Reorder the internal collection until the specified indices are reached.
                using (AcquireWriteLock())
                {
                    // Moving toward the front, for example [A,B,C,D] with Move(3,1): slot 3 takes
                    // C, slot 2 takes B, and then slot 1 takes D, giving [A,D,B,C].
                    if (newIndex < oldIndex)
                    {
                        for (int i = oldIndex; i > newIndex; i--)
                            base.SetItem(i, this[i - 1]);
                    }
                    else
                    {
                        // Moving toward the back, for example [A,B,C,D] with Move(0,2): slot 0
                        // takes B, slot 1 takes C, and then slot 2 takes A, giving [B,C,A,D].
                        for (int i = oldIndex; i < newIndex; i++)
                            base.SetItem(i, this[i + 1]);
                    }

                    // Every slot in between has already been shifted, so writing the saved item
                    // closes the gap left at newIndex.
                    base.SetItem(newIndex, movedItem);
                }

                // Build a View of the collection.
                using (View itemsView = new View(this))
                {
                    // Notify observers.
                    OnItemMoved(itemsView, movedItem, newIndex, oldIndex);
                }
            }
        }

        #endregion

        /// <summary>
        /// Returns an independent copy made under the read lock. Later changes to the collection do
        /// not affect it, and the caller can keep it after the lock is released.
        /// </summary>
        public List<T> GetSnapshot()
        {
            List<T> snapshot;
            using (AcquireReaderLock())
            {
                snapshot = this.ToList();
            }
            return snapshot;
        }

        /// <summary>
        /// Runs the callback against a live View while the read lock is held, so no write can
        /// happen during the call. The View is disposed afterwards, so holding on to it and using
        /// it later throws ObjectDisposedException. The callback must not change the collection,
        /// because that needs the upgradeable lock and this thread already holds a read lock.
        /// </summary>
        public void Consume(Action<IList<T>> itemsAtSubscription)
        {
            if (itemsAtSubscription == null) throw new ArgumentNullException("itemsAtSubscription");

            using (AcquireReaderLock())
            {
                using (var view = new View(this))
                {
                    itemsAtSubscription(view);
                }
            }
        }

        /// <summary>
        /// Same as the Action overload, but passes the callback's result back out. The return
        /// happens inside both using blocks, so the View is disposed and the lock released only
        /// after the result has been computed.
        /// </summary>
        public U Consume<U>(Func<IList<T>, U> itemsAtSubscription)
        {
            if (itemsAtSubscription == null) throw new ArgumentNullException("itemsAtSubscription");

            using (AcquireReaderLock())
            {
                using (var view = new View(this))
                {
                    return itemsAtSubscription(view);
                }
            }
        }

        /// <summary>
        /// Initial read and handler registration happen under one read lock, so no write can happen
        /// between what the callback sees and the moment the handler is attached.
        /// </summary>
        public IDisposable SubscribeWith(Action<IList<T>> itemsAtSubscription, ThreadSafeObservableCollectionChangedEventHandler changeHandler)
        {
            if (itemsAtSubscription == null) throw new ArgumentNullException("itemsAtSubscription");

            using (AcquireReaderLock())
            {
                using (var view = new View(this))
                {
                    itemsAtSubscription(view);
                }

                // Without a handler there is nothing to undo, so callers get null instead of a
                // disposable. The initial callback has still run.
                if (changeHandler == null) return null;

                CollectionChanged += changeHandler;
            }
            // Disposing the returned object runs a lambda that removes the same handler.
            return new ExitUsing(() => CollectionChanged -= changeHandler);
        }

        /// <summary>
        /// Like the Action overload, but the callback's result is returned through value, which is
        /// assigned before the handler check so it is set even when changeHandler is null.
        /// </summary>
        public IDisposable SubscribeWith<U>(Func<IList<T>, U> itemsAtSubscription, out U value, ThreadSafeObservableCollectionChangedEventHandler changeHandler)
        {
            if (itemsAtSubscription == null) throw new ArgumentNullException("itemsAtSubscription");

            using (AcquireReaderLock())
            {
                using (var view = new View(this))
                {
                    value = itemsAtSubscription(view);
                }

                if (changeHandler == null) return null;

                CollectionChanged += changeHandler;
            }
            return new ExitUsing(() => CollectionChanged -= changeHandler);
        }

        /// <summary>
        /// Detaches a handler added through SubscribeWith, as an alternative to disposing the
        /// object it returned.
        /// </summary>
        public void UnsubscribeWith(ThreadSafeObservableCollectionChangedEventHandler changeHandler)
        {
            CollectionChanged -= changeHandler;
        }

        /// <summary>
        /// The field is copied into a local first, so a handler removed on another thread cannot
        /// turn it null between the null check and the call.
        /// </summary>
        private void OnCollectionChanged(ThreadSafeObservableCollectionChangedEventArgs e)
        {
            ThreadSafeObservableCollectionChangedEventHandler handler = _collectionChanged;
            if (handler != null)
                handler(this, e);
        }

        // Nested types

        [Serializable]
        public struct Consumer
        {
            // Const Fields: Nil

            // Static Readonly Fields: Nil

            // Readonly Fields
            private readonly ThreadSafeObservableCollection<T> _owner;

            // Constructors and Destructor

            public Consumer(ThreadSafeObservableCollection<T> owner)
            {
                if (owner == null) throw new ArgumentNullException("owner");
                _owner = owner;
            }

            // Events: Nil

            // Properties

            public bool IsEmpty
            {
                // A default Consumer has no owner, so IsEmpty is true for a value that did not
                // come from a collection.
                get { return _owner == null; }
            }

            // Indexers: Nil

            // Methods

            public List<T> GetSnapshot()
            {
                // Every Consumer member forwards to the owner. The struct exposes reading and
                // subscribing but none of the mutating members.
                return _owner.GetSnapshot();
            }

            public void Consume(Action<IList<T>> itemsAtSubscription)
            {
                _owner.Consume(itemsAtSubscription);
            }

            public U Consume<U>(Func<IList<T>, U> itemsAtSubscription)
            {
                return _owner.Consume(itemsAtSubscription);
            }

            public IDisposable SubscribeWith(Action<IList<T>> itemsAtSubscription, ThreadSafeObservableCollectionChangedEventHandler changeHandler)
            {
                return _owner.SubscribeWith(itemsAtSubscription, changeHandler);
            }

            public IDisposable SubscribeWith<U>(Func<IList<T>, U> itemsAtSubscription, out U value, ThreadSafeObservableCollectionChangedEventHandler changeHandler)
            {
                return _owner.SubscribeWith(itemsAtSubscription, out value, changeHandler
                    );
            }

            public void UnsubscribeWith(ThreadSafeObservableCollectionChangedEventHandler changeHandler)
            {
                _owner.UnsubscribeWith(changeHandler);
            }
        }  // S.TSOC<T>.Consumer

        /// <summary>
        /// Read-only adapter over the live collection, not a copy. Reads reflect the current
        /// contents, and every mutator throws NotSupportedException. Dispose clears the owner
        /// reference, which is how a View handed to a handler or callback stops working once that
        /// call returns.
        /// </summary>
        private class View : IList<T>, IList, IDisposable
        {
            // Const Fields: Nil

            // Static Readonly Fields: Nil

            // Readonly Fields

            // Fields
            private IList<T> _owner;

            // Constructors and Destructor

            public View(ThreadSafeObservableCollection<T> owner)
            {
                _owner = owner;
            }

            // Events: Nil

            // Properties

            public int Count
            {
                get { return _owner.Count; }
            }

            /// <summary>
            /// Reported as read-only and fixed-size so that generic consumers do not try to modify
            /// the collection through it.
            /// </summary>
            public bool IsReadOnly
            {
                get { return true; }
            }

            int IList.Add(object item)
            {
                throw new NotSupportedException();
            }

            void IList.Clear()
            {
                throw new NotSupportedException();
            }

            bool IList.Contains(object item)
            {
                ThrowIfDisposed();
                return ((IList)_owner).Contains(item);
            }

            int IList.IndexOf(object item)
            {
                ThrowIfDisposed();
                return ((IList)_owner).IndexOf(item);
            }

            void IList.Insert(int index, object item)
            {
                throw new NotSupportedException();
            }

            bool IList.IsFixedSize
            {
                get { return true; }
            }

            void IList.Remove(object item)
            {
                throw new NotSupportedException();
            }

            void IList.RemoveAt(int index)
            {
                throw new NotSupportedException();
            }

            object IList.this[int index]
            {
                get { return _owner[index]; }
                set { throw new NotSupportedException(); }
            }

            void ICollection.CopyTo(Array array, int index)
            {
                ThrowIfDisposed();
                ((IList)_owner).CopyTo(array, index);
            }

            bool ICollection.IsSynchronized
            {
                get { return false; }
            }

            object ICollection.SyncRoot
            {
                get { return null; }
            }

            /// <summary>
            /// After this, the guarded members throw ObjectDisposedException through
            /// ThrowIfDisposed.
            /// </summary>
            void IDisposable.Dispose()
            {
                _owner = null;
            }

            IEnumerator IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }

            int IList<T>.IndexOf(T item)
            {
                ThrowIfDisposed();
                return _owner.IndexOf(item);
            }

            void IList<T>.Insert(int index, T item)
            {
                throw new NotSupportedException();
            }

            void IList<T>.RemoveAt(int index)
            {
                throw new NotSupportedException();
            }

            T IList<T>.this[int index]
            {
                get
                {
                    ThrowIfDisposed();
                    return _owner[index];
                }
                set { throw new NotSupportedException(); }
            }

            void ICollection<T>.Add(T item)
            {
                throw new NotSupportedException();
            }

            void ICollection<T>.Clear()
            {
                throw new NotSupportedException();
            }

            bool ICollection<T>.Contains(T item)
            {
                ThrowIfDisposed();
                return _owner.Contains(item);
            }

            void ICollection<T>.CopyTo(T[] array, int arrayIndex)
            {
                ThrowIfDisposed();
                _owner.CopyTo(array, arrayIndex);
            }

            bool ICollection<T>.Remove(T item)
            {
                throw new NotSupportedException();
            }

            // Methods

            public IEnumerator<T> GetEnumerator()
            {
                // Wraps the owner's enumerator so that enumeration also stops working once the
                // View is disposed.
                return new Enumerator(this);
            }

            // Private Methods

            private void ThrowIfDisposed()
            {
                if (_owner == null) throw new ObjectDisposedException(typeof(View).Name);
            }

            // Private nested classes

            private class Enumerator : IEnumerator<T>
            {
                // Const Fields: Nil

                // Static Readonly Fields: Nil

                // Readonly Fields: Nil

                // Fields
                private View _view;
                /// <summary>
                /// The underlying enumerator is taken from the owner when the wrapper is
                /// constructed. Each step then checks both this enumerator's own disposal and the
                /// View's.
                /// </summary>
                private IEnumerator<T> _underlying;

                // Constructors and Destructor

                public Enumerator(View view)
                {
                    _view = view;
                    _underlying = _view._owner.GetEnumerator();
                }

                // Events: Nil

                // Properties

                public T Current
                {
                    get
                    {
                        ThrowIfDisposed();
                        return _underlying.Current;
                    }
                }

                object IEnumerator.Current
                {
                    get { return Current; }
                }

                // Methods

                public void Dispose()
                {
                    _view = null;
                    _underlying = null;
                }

                public bool MoveNext()
                {
                    ThrowIfDisposed();
                    return _underlying.MoveNext();
                }

                public void Reset()
                {
                    ThrowIfDisposed();
                    _underlying.Reset();
                }

                // Private Methods

                private void ThrowIfDisposed()
                {
                    // Checking the View as well means an enumerator obtained inside a callback
                    // fails if it is used after the callback has returned, even though the
                    // enumerator itself was never disposed.
                    if (_view == null) throw new ObjectDisposedException(typeof(Enumerator).Name);
                    if (_view._owner == null) throw new ObjectDisposedException(typeof(View).Name);
                }
            } // S.TSOC<T>.View.Enumerator
        } // S.TSOC<T>.View

        /// <summary>
        /// A re-entrancy counter: Enter increments it, Dispose decrements it, and Busy is true
        /// while the count is above zero, so `using` blocks can be nested. One instance is kept per
        /// thread via ThreadLocal, so the counter is never shared between threads.
        /// </summary>
        [Serializable]
        private class SimpleMonitor : IDisposable
        {
            // Fields
            private int _busyCount;

            // Properties

            public bool Busy
            {
                get { return _busyCount > 0; }
            }

            // Methods

            public void Enter()
            {
                ++_busyCount;
            }

            public void Dispose()
            {
                --_busyCount;
            }
        }

        #region Collection Change Raiser Methods

        /// <summary>
        /// Each Acquire method enters a lock mode and returns a DisposeAction bound to the matching
        /// Exit call. A `using` block therefore releases the lock even when the body throws.
        /// </summary>
        private IDisposable AcquireReaderLock()
        {
            _locker.EnterReadLock();
            return new DisposeAction(_locker.ExitReadLock);
        }

        private IDisposable AcquireUpgradeableReadLock()
        {
            _locker.EnterUpgradeableReadLock();
            return new DisposeAction(_locker.ExitUpgradeableReadLock);
        }

        /// <summary>
        /// Called only while the upgradeable lock is held. Because that lock admits one thread at a
        /// time, this upgrade never waits on another thread that is also trying to upgrade.
        /// </summary>
        private IDisposable AcquireWriteLock()
        {
            _locker.EnterWriteLock();
            return new DisposeAction(_locker.ExitWriteLock);
        }

        /// <summary>
        /// These raisers wrap the View and the change data in the matching base event-args shape
        /// and send it to OnCollectionChanged.
        /// </summary>
        private void OnItemAdded(View view, object item, int index)
        {
            OnCollectionChanged(
                new ThreadSafeObservableCollectionChangedEventArgs(view,
                NotifyCollectionChangedAction.Add,
                item, index));
        }

        private void OnItemRemoved(View view, object item, int index)
        {
            OnCollectionChanged(
                new ThreadSafeObservableCollectionChangedEventArgs(view,
                NotifyCollectionChangedAction.Remove,
                item, index));
        }

        private void OnItemMoved(View view, object item, int index, int oldIndex)
        {
            OnCollectionChanged(
                new ThreadSafeObservableCollectionChangedEventArgs(view,
                NotifyCollectionChangedAction.Move,
                item, index, oldIndex));
        }

        /// <summary>
        /// The arguments are passed as newItem then oldItem, which is the order the five-argument
        /// base constructor expects for Replace.
        /// </summary>
        private void OnItemReplaced(View view, object oldItem, object newItem, int index)
        {
            OnCollectionChanged(
                new ThreadSafeObservableCollectionChangedEventArgs(view,
                NotifyCollectionChangedAction.Replace,
                newItem, oldItem, index));
        }

        private void OnCollectionReset(View view)
        {
            OnCollectionChanged(
                new ThreadSafeObservableCollectionChangedEventArgs(view,
                NotifyCollectionChangedAction.Reset));
        }

        /// <summary>
        /// Returns the calling thread's own monitor instance.
        /// </summary>
        private SimpleMonitor Monitor { get { return _monitor.Value; } }

        #endregion
    } // S.TSOC<T>

    /// <summary>
    /// Standard collection-change arguments plus the View the change was raised with. Each
    /// constructor forwards to the base constructor with the same shape, so that base class still
    /// validates the action against the items given.
    /// </summary>
    public class ThreadSafeObservableCollectionChangedEventArgs : NotifyCollectionChangedEventArgs
    {
        // Const Fields: Nil

        // Static Readonly Fields: Nil

        // Readonly Fields
        private readonly IList _view;

        // Constructors and Destructor

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action)
            : base(action)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, object changedItem)
            : base(action, changedItem)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, object changedItem, int index)
            : base(action, changedItem, index)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, IList changedItems)
            : base(action, changedItems)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, IList changedItems, int startingIndex)
            : base(action, changedItems, startingIndex)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, object newItem, object oldItem)
            : base(action, newItem, oldItem)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, object newItem, object oldItem, int index)
            : base(action, newItem, oldItem, index)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, IList newItems, IList oldItems)
            : base(action, newItems, oldItems)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, IList newItems, IList oldItems, int startingIndex)
            : base(action, newItems, oldItems, startingIndex)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, object changedItem, int index, int oldIndex)
            : base(action, changedItem, index, oldIndex)
        {
            _view = view;
        }

        public ThreadSafeObservableCollectionChangedEventArgs(IList view, NotifyCollectionChangedAction action, IList changedItems, int index, int oldIndex)
            : base(action, changedItems, index, oldIndex)
        {
            _view = view;
        }

        // Events: Nil

        // Properties

        public IList View
        {
            // Valid only while the handlers are running, because the View is disposed right after
            // they return.
            get { return _view; }
        }

        // Indexers: Nil

        // Methods: Nil
    } // S.TSOCCEA
}
