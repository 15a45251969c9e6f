/*
 * Keeps a thread-safe collection of instruments with no two sharing an identifier, and relays
 * their order events to its own subscribers. It listens to the instrument collection of each
 * adapter in Core.AdapterManager at construction, and adds, removes, clears or replaces entries as
 * that collection changes. Each instrument added is wired up on the way in: its OrderAdded and
 * Detaching events are hooked and it is attached to the position manager, and removal undoes these
 * steps. An instrument raising Detaching removes itself from the set. _setMutex guards the
 * collection, though in AddInstrument and RemoveInstrument the event wiring runs outside it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.CALRAREN
{
    public class InstrumentSet : IDisposable
    {
        private readonly object _setMutex = new object();
        private readonly ThreadSafeObservableCollection<IInstrument> _instruments;
        private readonly PositionManager _positionManager;

        public ThreadSafeObservableCollection<IInstrument>.Consumer Instruments { get { return _instruments.ConsumerManager; } }

        internal InstrumentSet(AdapterManager adapterManager, PositionManager positionManager)
        {
            _instruments = new ThreadSafeObservableCollection<IInstrument>();
            _positionManager = positionManager;

            // Only adapters present in Core.AdapterManager at this moment are hooked.
            var adapters = Core.AdapterManager.Adapters;
            foreach (var adapter in adapters.Values)
            {
                adapter.Instruments.CollectionChanged += adapter_Instruments_CollectionChanged;
            }
        }

        void adapter_Instruments_CollectionChanged(object sender, ConcurrentDictionaryViewChangedEventArgs e)
        {
            // Each event value is a leased reference, and it is the leased object itself that is
            // added to or removed from the set.
            var adapter = ((LeasedReference<IInstrumentAdapter>)e.Value).Reference;
            switch (e.Action)
            {
                case ConcurrentDictionaryViewChangeAction.Add:
                    AddInstrument(adapter);
                    break;
                case ConcurrentDictionaryViewChangeAction.Remove:
                    RemoveInstrument(adapter);
                    break;
                case ConcurrentDictionaryViewChangeAction.Reset:
                    // Reset unhooks every instrument before clearing, and holds the lock
                    // throughout so that no add can slip in between.
                    lock (_setMutex)
                    {
                        foreach (var instrument in _instruments)
                            UnsubscribeFromInstrument(instrument);
                        _instruments.Clear();
                    }
                    break;
                case ConcurrentDictionaryViewChangeAction.Replace:
                    // A replace that brings back the same lease object does nothing. Otherwise the
                    // old entry is removed and the new one added as one locked step; the locks
                    // taken inside those methods re-enter the same monitor.
                    if (e.OldValue != e.Value)
                        lock (_setMutex)
                        {
                            RemoveInstrument(((LeasedReference<IInstrumentAdapter>)e.OldValue).Reference);
                            AddInstrument(adapter);
                        }
                    break;
            }
        }

        public IInstrument GetOrAddInstrument(InstrumentIdentifier instrumentIdentifier)
        {
            // The default identifier is rejected before any lookup is made.
            if (instrumentIdentifier == default(InstrumentIdentifier))
                throw new ArgumentException("instrumentIdentiifer may not be default", "instrumentIdentifier");

            IInstrument returnedInstrument;
            lock (_setMutex)
            {
                // The lock covers only this search. An instrument not found here is opened through
                // the adapter named by its Source, and that result is returned without this method
                // adding it to the set.
                returnedInstrument = _instruments.FirstOrDefault(x => x.Identifier == instrumentIdentifier);
                if (returnedInstrument != null)
                    return returnedInstrument;
            }

            AdapterInfo adapter;
            if (!Core.AdapterManager.Adapters.TryGetValue(instrumentIdentifier.Source, out adapter))
                throw new ArgumentException("InstrumentIdentifier does not identify an instrument with a valid adapter source", "instrumentIdentifier");

            return adapter.OpenInstrument(instrumentIdentifier);
        }

        public bool AddInstrument(IInstrument instrument)
        {
            lock (_setMutex)
            {
                // Duplicates are detected by Identifier, not by object identity. A second
                // instrument with an existing identifier is refused with false and is never
                // subscribed.
                var existingInstrument = _instruments.FirstOrDefault(x => x.Identifier == instrument.Identifier);
                if (existingInstrument != null)
                    return false;

                _instruments.Add(instrument);
            }

            // Subscription happens after the lock is released, and only for instruments that were
            // actually added.
            SubscribeToInstrument(instrument);

            return true;
        }

        private bool RemoveInstrument(IInstrument instrument)
        {
            // Events are unhooked and the position manager is detached even when the instrument
            // was not in the set; the return value only reports whether it was removed.
            UnsubscribeFromInstrument(instrument);

            lock (_setMutex)
            {
                return _instruments.Remove(instrument);
            }
        }

        private void SubscribeToInstrument(IInstrument instrument)
        {
            instrument.OrderAdded += Instrument_OrderAdded;

            instrument.Detaching += instrument_Detaching;

            _positionManager.Attach(instrument);
        }

        private void UnsubscribeFromInstrument(IInstrument instrument)
        {
            _positionManager.Detach(instrument);

            instrument.OrderAdded -= Instrument_OrderAdded;

            instrument.Detaching -= instrument_Detaching;
        }

        public void AddInstruments(params IInstrument[] instruments)
        {
            foreach (var instrument in instruments)
            {
                AddInstrument(instrument);
            }
        }

        public void Dispose()
        {
            _instruments.Clear();
        }

        private void Instrument_OrderAdded(object sender, OrderAddedEventArgs e)
        {
            OnOrderAdded(e.Order);
        }

        void instrument_Detaching(object sender, EventArgs e)
        {
            // The sender is the detaching instrument. The cast assumes that only instruments
            // hooked by SubscribeToInstrument raise this handler.
            RemoveInstrument((IInstrument)sender);
        }
        #region Order Event

        public event OrderEventHandler OrderAdded;

        protected void OnOrderAdded(Order order)
        {
            // The delegate is copied first, so a subscriber leaving between the null check and the
            // call cannot cause a null invocation.
            var handler = OrderAdded;
            if (handler != null)
            {
                handler(this, new OrderEventArgs(order));
            }
        }

        #endregion

        #region RFQ Event

        public event RequestForQuoteEventHandler RequestForQuote;

        private void OnRequestForQuote(RequestForQuoteEventArgs e)
        {

            var handler = RequestForQuote;
            if (handler != null)
            {
                handler(this, e);
            }
        }
        #endregion
    }
}
