using System;
using System.Collections.Generic;
using System.Windows.Threading;
using BRINENOR.CALRAREN;
using T4;
using T4.API;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    /// <summary>
    /// <para>
    /// Loads WELVANIX markets for adapter instruments.
    /// </para>
    /// <para>
    /// Each loaded market is queued and assigned to its instrument in batches by a timer.
    /// Instruments whose market could not be found are notified.
    /// </para>
    /// </summary>
    internal class WELVANIXInstrumentSubscriber : IDisposable
    {
        #region Private Fields

        readonly WELVANIX _welvanix;

        // pending SetMarketForInstruments calls
        Queue<Tuple<WELVANIXAdapterInstrument, Market>> _setMarketForInstrumentsQueue = new Queue<Tuple<WELVANIXAdapterInstrument, Market>>();
        readonly object _setMarketForInstrumentsMutex = new object();
        // timer with 5 sec interval throttles PropertyChanged event, which triggers many updates that in turn triggers lock contention
        readonly DispatcherTimer _setMarketForInstrumentsTimer;
        bool _disposed;

        #endregion

        #region Constructors
        public WELVANIXInstrumentSubscriber(WELVANIX welvanix)
        {
            _welvanix = welvanix;
            // timer with 5 sec interval throttles PropertyChanged event, which triggers many updates that in turn triggers lock contention
            _setMarketForInstrumentsTimer = new DispatcherTimer
            {
                Interval = TimeSpan.FromSeconds(5)
            };
            _setMarketForInstrumentsTimer.Tick += PeriodicSetMarketForInstruments;
        }
        #endregion
        #region Public Methods

        public void Dispose()
        {
            _disposed = true;
            // Taken under the mutex so a concurrent enqueue cannot switch the timer back on after
            // this point.
            lock(_setMarketForInstrumentsMutex)
                _setMarketForInstrumentsTimer.IsEnabled = false;
        }

        public void Subscribe(WELVANIXAdapterInstrument adapterInstrument, string exchangeID, string contractID, string marketID)
        {
            // Dispose only stops the timer, so new loads after it are refused here instead of
            // being queued and never applied.
            if (_disposed) throw new ObjectDisposedException(GetType().Name);

            var marketLoader = new MarketLoader(_welvanix.Host);
            // Declared before assignment so the handler can unsubscribe itself; each loader fires
            // once and is then closed.
            MarketLoader.MarketLoadCompleteEventHandler marketLoadComplete = null;
            marketLoadComplete = (poMarketLoader, poMarket) =>
            {
                lock(_setMarketForInstrumentsMutex)
                {
                    if(!_disposed)
                    {
                        _setMarketForInstrumentsQueue.Enqueue(Tuple.Create(adapterInstrument, poMarket));
                        _setMarketForInstrumentsTimer.IsEnabled = true;
                    }
                }
                // Unhooking before Close keeps the closure, and with it the instrument, from being
                // held by the loader.
                marketLoader.MarketLoadComplete -= marketLoadComplete;
                marketLoader.Close();
            };
            marketLoader.MarketLoadComplete += marketLoadComplete;
            marketLoader.LoadMarket(exchangeID, contractID, marketID);
        }
        #endregion

        private void PeriodicSetMarketForInstruments(object sender, EventArgs e)
        {
            // The reference is read before taking the lock, but the swap only happens inside it,
            // so a late enqueue lands in the new queue and is never lost.
            Queue<Tuple<WELVANIXAdapterInstrument, Market>> queue = _setMarketForInstrumentsQueue;
            lock(_setMarketForInstrumentsMutex)
            {
                // Once disposed, queued items are dropped without being applied.
                if(_disposed) return; // don't worry about unreferenced queue - we are already disposed
                _setMarketForInstrumentsQueue = new Queue<Tuple<WELVANIXAdapterInstrument, Market>>();
                // The timer stays off until the next market load re-enables it, so it never ticks
                // on an empty queue.
                _setMarketForInstrumentsTimer.IsEnabled = false;
            }
            // The loop runs outside the lock so that setting Market, whose updates cause
            // contention, never blocks loaders enqueuing new markets.
            foreach(Tuple<WELVANIXAdapterInstrument, Market> item in queue)
            {
                WELVANIXAdapterInstrument adapterInstrument = item.Item1;
                Market market = item.Item2;
                // A null market means the load found nothing; the instrument's market is cleared
                // and it is told it was not found.
                if(market != null) adapterInstrument.Market = market;
                else {
                    adapterInstrument.Market = null;
                    adapterInstrument.OnNotFound();
                }
            }
        }
    }
}
