/*
 * Buffers add, change and remove notifications for items of a set and republishes them in batches
 * at most once per buffer interval. Each accepted call updates the buffers under _lock and pushes
 * a new version number into a subject. Rx Sample forwards the latest version to ProcessOutgoing
 * once per interval, and only when one arrived; ProcessOutgoing swaps the buffers for empty ones
 * and raises the events. Calls for the same item within one interval are merged, so listeners see
 * the net effect, raised in the order removals, then reset or changes, then adds.
 */
using System;
using System.Collections.Generic;
using System.Reactive.Linq;
using System.Reactive.Subjects;

namespace BRINENOR.GK3
{
    public class SetActionCoalescer<T>
        : ISetActions<T>
        , ISetEvents<T>
        , IDisposable
    {
        #region Nested types (SetItemAction)

        private enum SetItemAction
        {
            Add,
            Change,
            Remove
        }

        #endregion

        #region Fields

        private readonly object _lock = new object();

        /// <summary>
        /// Net pending action per item. Each key also sits in exactly one of _bufferedAdds,
        /// _bufferedChanges or _bufferedRemoves, matching its value.
        /// </summary>
        private Dictionary<T, SetItemAction> _bufferedItemActions = new Dictionary<T, SetItemAction>();
        private HashSet<T> _bufferedAdds = new HashSet<T>();
        /// <summary>
        /// A null value is a change without a property list, and later merges leave such an entry
        /// null.
        /// </summary>
        private Dictionary<T, ISet<string>> _bufferedChanges = new Dictionary<T, ISet<string>>();
        private HashSet<T> _bufferedRemoves = new HashSet<T>();

        private Subject<int> _versionSubject;
        private IDisposable _outSubscription;
        /// <summary>
        /// Starts at 1 and is incremented before each emission; ProcessOutgoing uses it only for
        /// the log line.
        /// </summary>
        private int _version;
        /// <summary>
        /// _reset makes Change calls ignored until the next publish. _removeAll makes the next
        /// publish raise ItemsRemoved without an item list.
        /// </summary>
        private bool _reset;
        private bool _removeAll;
        private bool _disposed;

        #endregion

        #region Events implementation

        public event ItemsAddedEventHandler<T> ItemsAdded;

        public event ItemsChangedEventHandler<T> ItemsChanged;

        public event ItemsRemovedEventHandler<T> ItemsRemoved;

        public event ItemsResetEventHandler ItemsReset;

        #endregion

        #region Constructors

        public SetActionCoalescer(TimeSpan bufferTime)
        {
            _version = 1;
            _versionSubject = new Subject<int>();
            // Sample emits the most recent version at the end of each bufferTime period in which
            // at least one arrived, so a burst of calls produces one ProcessOutgoing per period.
            _outSubscription = _versionSubject
                .Sample(bufferTime)
                .Subscribe(ProcessOutgoing);
        }

        #endregion

        #region Methods

        public void Dispose()
        {
            if (_disposed)
                return;

            // After disposal the other public methods throw ObjectDisposedException, since each
            // checks _disposed first.
            _versionSubject.Dispose();
            _versionSubject = null;

            _outSubscription.Dispose();
            _outSubscription = null;

            _disposed = true;
        }

        public void AddItem(T item)
        {
            ProcessIncoming(item, SetItemAction.Add);
        }

        public void ChangeItem(T item, ISet<string> changedProperties = null)
        {
            ProcessIncoming(item, SetItemAction.Change, changedProperties);
        }

        public void RemoveItem(T item)
        {
            ProcessIncoming(item, SetItemAction.Remove);
        }

        public void RemoveAllItems()
        {
            if (_disposed)
                throw new ObjectDisposedException("this");

            lock (_lock)
            {
                // Pending item actions are dropped, but adds made after this call and before the
                // next publish are kept and raised after the ItemsRemoved event.
                _removeAll = true;

                _bufferedAdds.Clear();
                _bufferedChanges.Clear();
                _bufferedRemoves.Clear();
                _bufferedItemActions.Clear();

                EmitVersion();
            }
        }

        public void ResetItems()
        {
            if (_disposed)
                throw new ObjectDisposedException("this");

            Dictionary<T, ISet<string>> newBufferedChanges = new Dictionary<T, ISet<string>>();

            lock (_lock)
            {
                _reset = true;

                // Buffered changes are discarded because the reset event takes their place, and
                // their entries in _bufferedItemActions go too so the two maps stay in step.
                foreach (T key in _bufferedChanges.Keys)
                    _bufferedItemActions.Remove(key);

                _bufferedChanges = newBufferedChanges;

                EmitVersion();
            }
        }

        private void ProcessIncoming(T item, SetItemAction action, ISet<string> changedProperties = null)
        {
            if (_disposed)
                throw new ObjectDisposedException("this");

            // A pending reset covers every change, so Change calls are dropped until the next
            // publish clears _reset.
            if (_reset && action == SetItemAction.Change)
                return;

            bool shouldEmit = false;

            lock (_lock)
            {
                SetItemAction bufferedAction;

                if (_bufferedItemActions.TryGetValue(item, out bufferedAction))
                {
                    // Only Change entries have a value in _bufferedChanges, and for other actions
                    // the indexer would throw, so null is used.
                    ISet<string> bufferedChanges = bufferedAction == SetItemAction.Change
                        ? _bufferedChanges[item]
                        : null;

                    switch (action)
                    {
                        // Add after Add or after Change leaves the buffer as it is.
                        case SetItemAction.Add:
                            switch (bufferedAction)
                            {
                                // Remove then Add of x in one period becomes a Change of x with a
                                // null property set, so neither a removal nor an addition is
                                // raised for x.
                                case SetItemAction.Remove:
                                    _bufferedRemoves.Remove(item);
                                    _bufferedChanges[item] = null;
                                    _bufferedItemActions[item] = SetItemAction.Change;
                                    shouldEmit = true;
                                    break;
                            }
                            break;
                        // Change after Add or after Remove is dropped. Change after Change merges
                        // the property sets, unless the buffered set is null, which stays null. A
                        // new null set replaces a buffered list.
                        case SetItemAction.Change:
                            switch (bufferedAction)
                            {
                                case SetItemAction.Change:
                                    if (bufferedChanges != null)
                                    {
                                        if (changedProperties == null)
                                        {
                                            _bufferedChanges[item] = null;
                                            shouldEmit = true;
                                        }
                                        else
                                        {
                                            // The merged properties go into a new set, so the set
                                            // passed in by the caller is left as it was.
                                            HashSet<string> mergedChanges = new HashSet<string>(bufferedChanges);
                                            mergedChanges.UnionWith(changedProperties);
                                            _bufferedChanges[item] = mergedChanges;
                                            shouldEmit = true;
                                        }
                                    }
                                    break;
                            }
                            break;
                        // Remove after Add cancels both, so listeners never hear of the item.
                        // Remove after Change turns into a plain Remove, and Remove after Remove
                        // does nothing.
                        case SetItemAction.Remove:
                            switch (bufferedAction)
                            {
                                case SetItemAction.Add:
                                    _bufferedAdds.Remove(item);
                                    _bufferedItemActions.Remove(item);
                                    shouldEmit = true;
                                    break;
                                case SetItemAction.Change:
                                    _bufferedChanges.Remove(item);
                                    _bufferedRemoves.Add(item);
                                    _bufferedItemActions[item] = SetItemAction.Remove;
                                    shouldEmit = true;
                                    break;
                            }
                            break;
                    }
                }
                else
                {
                    // This is the item's first action in this period, so it is stored as is.
                    switch (action)
                    {
                        case SetItemAction.Add:
                            _bufferedAdds.Add(item);
                            break;
                        case SetItemAction.Change:
                            _bufferedChanges.Add(item, changedProperties);
                            break;
                        case SetItemAction.Remove:
                            _bufferedRemoves.Add(item);
                            break;
                    }

                    _bufferedItemActions.Add(item, action);
                    shouldEmit = true;
                }

                // Emitting inside the lock keeps the version increments and OnNext calls in the
                // same order as the buffer updates.
                if (shouldEmit)
                    EmitVersion();
            }
        }

        private void EmitVersion()
        {
            _versionSubject.OnNext(++_version);
        }

        private void ProcessOutgoing(int version)
        {
            // The replacements are built outside the lock, so inside it the buffers are only
            // swapped and callers of AddItem and the rest wait briefly.
            Dictionary<T, SetItemAction> newBufferedItemActions = new Dictionary<T, SetItemAction>();
            HashSet<T> newBufferedRemoves = new HashSet<T>();
            Dictionary<T, ISet<string>> newBufferedChanges = new Dictionary<T, ISet<string>>();
            HashSet<T> newBufferedAdds = new HashSet<T>();

            HashSet<T> processRemoves;
            bool processReset;
            bool processRemoveAll;
            Dictionary<T, ISet<string>> processChanges;
            HashSet<T> processAdds;
            int processVersion;

            lock (_lock)
            {
                // The old item-action map is dropped, while the other buffers are handed to the
                // event handlers.
                _bufferedItemActions = newBufferedItemActions;

                processRemoves = _bufferedRemoves;
                _bufferedRemoves = newBufferedRemoves;

                processReset = _reset;
                _reset = false;

                processRemoveAll = _removeAll;
                _removeAll = false;

                processChanges = _bufferedChanges;
                _bufferedChanges = newBufferedChanges;

                processAdds = _bufferedAdds;
                _bufferedAdds = newBufferedAdds;

                processVersion = _version;
            }

            Console.WriteLine("Publishing version " + processVersion);

            // Events are raised after the lock is released, so a handler that calls AddItem or the
            // others adds to the next period instead of blocking. A RemoveAll takes the place of
            // any removals buffered after it in the same period.
            if (processRemoveAll)
            {
                if (ItemsRemoved != null)
                    ItemsRemoved(this, new ItemsRemovedEventArgs<T>());
            }
            else if (processRemoves.Count > 0)
            {
                if (ItemsRemoved != null)
                    ItemsRemoved(this, new ItemsRemovedEventArgs<T>() { Items = processRemoves });
            }

            // In the same way, a reset takes the place of the buffered changes.
            if (processReset)
            {
                if (ItemsReset != null)
                    ItemsReset(this, EventArgs.Empty);
            }
            else if (processChanges.Count > 0)
            {
                if (ItemsChanged != null)
                    ItemsChanged(this, new ItemsChangedEventArgs<T>() { Changes = processChanges });
            }

            if (processAdds.Count > 0)
            {
                if (ItemsAdded != null)
                    ItemsAdded(this, new ItemsAddedEventArgs<T>() { Items = processAdds });
            }
        }

        #endregion
    }
}
