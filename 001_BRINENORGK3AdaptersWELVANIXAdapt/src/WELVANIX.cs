/*
 * Connects a T4.API Host to the GK3 adapter framework and turns broker events into GK3 orders,
 * fills and RFQs. The constructor logs in and blocks until the host reports success or failure.
 * After that, account, order, fill and RFQ events are mostly moved onto the adapter's own context
 * through SynchroneInvokeHelper before they touch GK3 objects. Broker orders are matched to GK3
 * orders through the static OrderMapWELVANIX2GK map, which GetOrAddOrder fills on first sight.
 * Outgoing sends are counted per one-second timer window; once the window is full, new orders are
 * queued and changes become a cancel followed by a new order. Instrument browsing is served level
 * by level (exchange, contract, market) through a facet producer fed by list-completion events.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows.Threading;
using System.Collections.Generic;
using T4;
using T4.API;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Enumeration;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Globalization;
using System.Threading;
using System.ComponentModel;
using System.Runtime.ConstrainedExecution;
using System.Security;
using System.Collections.Concurrent;
using T4.TraceListener;
using System.Xml;
using Order = T4.API.Order;
using Account = T4.API.Account;
using Position = T4.API.Position;
using OrderType = BRINENOR.CALRAREN.Enumeration.OrderType;
using OrderStatus = T4.OrderStatus;
using OrderSource = BRINENOR.CALRAREN.Enumeration.OrderSource;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    /// <summary>
    /// Much of the mutable state here (the order queue, the cancel-replace map, the instrument
    /// table) is changed inside delegates run through SynchroneInvokeHelper with this adapter as
    /// the target. Later login events after the first one mark instruments unavailable and orders
    /// stale until the next success.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal sealed class WELVANIX : AdapterBase<WELVANIXAdapterInstrument>, ICTS
    {
        #region cctor
        private static readonly ILog _logger = new PrefixedLog(Log.ByType(typeof(WELVANIX)), "WELVANIX");
        #endregion

        public readonly WeakReferenceTable<WELVANIXAdapterInstrument> WeakReferenceTable;
        public readonly Dictionary<string, WeakReference<WELVANIXAdapterInstrument>> FuturesSubscribed;
        public readonly Dictionary<string, List<WeakReference<WELVANIXAdapterInstrument>>> OptionsNeedingFuture;
        /// <summary>
        /// Keyed by market ID. marketLoader_MarketLoadComplete looks an ID up here when a load
        /// returns no market, and notifies the instrument through OnUnderlyingNotFound if it is
        /// still alive. Entries are held weakly, so an instrument that has been collected is
        /// skipped.
        /// </summary>
        public readonly Dictionary<string, WeakReference<WELVANIXAdapterInstrument>> AttemptedFutures;
        public void DumpInstruments()
        {
        }
        public void DumpUnloadedInstruments()
        {
        }

        #region Const
        public const string AdapterName = "WELVANIX";
        /// <summary>
        /// Compared with a strict greater-than, so deferral starts only once the counter reaches
        /// 50. For example, with 49 sends counted the next request still goes straight through;
        /// with 50 counted it is deferred.
        /// </summary>
        private const int orderPerSecondCapacity = 49;

        #region Trace Configuration Settings
        /// <summary>
        /// These values are written as string attributes of the configSection element built in
        /// SetupTraceConfiguration.
        /// </summary>
        private class T4TraceConstants
        {
            public const bool Saving = true;
            public const string Path = @":\";
            public const int MaxFileSize = 5;
            public const int KeepDays = 7;
            public const int MinFreeDiskSpace = 100;
        }
        #endregion
        #endregion

        #region WELVANIX

        #region Private members
        private TraceListener _traceListener;

        /// <summary>
        /// Starts at DateTime.MinValue, so the first time the instrument cap is exceeded the error
        /// is logged at once. After each log CreateAdapterInstrument moves it 5 seconds ahead.
        /// </summary>
        private DateTime _nextExceededInstrumentLimitErrorMessageLogTime;

        /// <summary>
        /// Maps a GK3 order whose change was throttled to its queued replacement. An entry exists
        /// only while the cancel of the old order is outstanding. The Pull, PullFail or PullReject
        /// update for that order removes it, and so does ForgetOrder.
        /// </summary>
        private readonly Dictionary<BRINENOR.CALRAREN.Order, WELVANIXQueueOrder> _cancelReplaceOrders = new Dictionary<BRINENOR.CALRAREN.Order, WELVANIXQueueOrder>();

        /// <summary>
        /// Pool of OrderUpdate objects. Accounts_OrderUpdate takes one and resets it from the
        /// incoming order, or creates one when the bag is empty, and adds it back after dispatch.
        /// </summary>
        private readonly ConcurrentBag<OrderUpdate> _availableOrderUpdateInstances = new ConcurrentBag<OrderUpdate>();

        /// <summary>
        /// Set by Host_LoginSuccess or Host_LoginFailure to release the constructor's wait. The
        /// constructor then sets it to null, and the login handlers use that null to tell a later
        /// reconnect from the first login.
        /// </summary>
        private readonly AutoResetEvent _initialConnectionEvent;

        /// <summary>
        /// Set by Close before the synchronous shutdown. The posted loop in account_AccountComplete
        /// checks it before each order, so order loading stops once closing has begun.
        /// </summary>
        private volatile bool _closeRequested;
        #endregion

        #region Public properites

        #region Host
        public Host Host { get; private set; }
        #endregion

        #region Exchanges
        public ExchangeList Exchanges
        {
            get
            {
                return Host.MarketData.Exchanges;
            }
        }
        #endregion
        #endregion

        #region Order Throttling

        /// <summary>
        /// Created by the first UpdateOrderTimerInfo call. Each tick ends the current one-second
        /// window: it stops the timer, zeroes the counter and resends everything in _queuedOrders.
        /// </summary>
        private DispatcherTimer _orderLimitTimer;

        /// <summary>
        /// Holds deferred requests in arrival order. New orders enter from ThrottleRequest;
        /// replacements enter only after their cancel has been confirmed by a Pull update in
        /// Accounts_OrderUpdate.
        /// </summary>
        private Queue<WELVANIXQueueOrder> _queuedOrders;

        /// <summary>
        /// Sends counted in the current window. UpdateOrderTimerInfo increments it and
        /// OrderLimitTimerTick resets it to zero.
        /// </summary>
        private int _ordersSentPerSecond;

        /// <summary>
        /// Runs on the adapter's context via PostOrExecute. The queue is swapped for a fresh one
        /// before draining, so anything enqueued while old entries are resent lands in the new
        /// queue and waits for a later tick. New actions resend through NewOrder and Change actions
        /// through CancelReplaceNewOrder; any other action throws.
        /// </summary>
        private void OrderLimitTimerTick(object sender, EventArgs e)
        {
            SynchroneInvokeHelper.PostOrExecute(this, () =>
            {
                // Stopping here means the timer ticks again only after UpdateOrderTimerInfo
                // restarts it on the next counted send.
                _orderLimitTimer.IsEnabled = false;
                _ordersSentPerSecond = 0;

                var localOrderQueue = _queuedOrders;
                _queuedOrders = new Queue<WELVANIXQueueOrder>();
                while (localOrderQueue.Count > 0)
                {
                    var o = localOrderQueue.Dequeue();
                    var order = o.Order;
                    var instrument = o.Instrument;
                    switch (o.Action)
                    {
                        case WELVANIXQueueAction.New:
                            instrument.NewOrder(order);
                            break;
                        case WELVANIXQueueAction.Change:
                            instrument.CancelReplaceNewOrder(order);
                            break;
                        default:
                            throw new InvalidOperationException("Unexpected order action");
                    }
                }
            });
        }

        /// <summary>
        /// Called once per counted send. The first call builds the timer with the overload that
        /// takes a handler and a dispatcher, which starts it on the current thread's dispatcher.
        /// Later calls restart it in case a tick has stopped it. In every case the send is added to
        /// the current window's count.
        /// </summary>
        public void UpdateOrderTimerInfo()
        {
            if (_orderLimitTimer == null)
            {
                _orderLimitTimer = new DispatcherTimer(
                TimeSpan.FromSeconds(1),
                DispatcherPriority.Normal,
                OrderLimitTimerTick,
                Dispatcher.CurrentDispatcher);
            }
            else
            {
                _orderLimitTimer.Start();
            }
            _ordersSentPerSecond++;
        }

        /// <summary>
        /// Records the pending replacement and then cancels the live order, both on the adapter's
        /// context. The replacement is sent only after Accounts_OrderUpdate sees the Pull for this
        /// order. Dictionary.Add throws if the order already has a pending replacement.
        /// </summary>
        public void AddCancelReplaceOrder(BRINENOR.CALRAREN.Order order, WELVANIXQueueOrder queueOrder)
        {
            SynchroneInvokeHelper.PostOrExecute(this,
                () =>
                {
                    _cancelReplaceOrders.Add(order, queueOrder);
                    ((IInstrumentAdapter)order.Instrument).AdapterInstrument.CancelOrder(order);
                });
        }

        /// <summary>
        /// Throttles ordering by queuing orders that would surpass the WELVANIX OPS Limits. Once those limits have been met
        /// the queued orders are sent. This prevents order failures due to exceeded OPS limits.
        /// </summary>
        public bool ThrottleRequest(WELVANIXAdapterInstrument instrument, WELVANIXQueueAction action, BRINENOR.CALRAREN.Order order, Price price = new Price(), uint qty = 0)
        {
            // Returns true when the request was deferred here, and false when the window still has
            // room and nothing was done. A Change is not queued directly: the live order is
            // cancelled first and its replacement waits in _cancelReplaceOrders. When the caller
            // omits price and qty, they default to an empty Price and zero.
            if (_ordersSentPerSecond > orderPerSecondCapacity)
            {
                var queueOrder = new WELVANIXQueueOrder(instrument, action, order, price, qty);

                switch (queueOrder.Action)
                {
                    case WELVANIXQueueAction.Change:
                        AddCancelReplaceOrder(order, queueOrder);
                        break;
                    case WELVANIXQueueAction.New:
                        _queuedOrders.Enqueue(queueOrder);
                        break;
                    default:
                        throw new ArgumentException("Unexpected WELVANIXQueueAction Type");
                }
                return true;
            }
            return false;
        }


        #endregion

        #region Depth pricing
        #region DepthBuffer
        public DepthBuffer DepthBuffer { get; private set; }
        #endregion

        #endregion

        /// <summary>
        /// True when the logged-in user has the Charting role. When Host is null, the
        /// null-conditional yields null and the fallback makes the result true.
        /// CreateAdapterInstrument uses this to choose the lower 500-instrument cap.
        /// </summary>
        public bool IsBasicCharting()
        {
            return Host?.Users[Host.Username].IsInRole("Charting") ?? (true);
        }

        #region RaiseInstrumentSubscribed
        public void RaiseInstrumentSubscribed(IInstrument instrument)
        {
            OnInstrumentSubscribed(new InstrumentEventArgs(instrument));
        }
        #endregion

        #region InstrumentSubscriber
        public WELVANIXInstrumentSubscriber InstrumentSubscriber { get; private set; }
        #endregion

        #region GetInstrumentFacet

        #region _instrumentFacetProducer

        #region WELVANIXInstrumentFacetProducer

        /// <summary>
        /// Links the framework's facet machinery to this adapter. Requests for available items are
        /// forwarded to WELVANIX.GetAvailableItems. Results that arrive later are pushed through
        /// Produce and Completed on this same object.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
        private sealed class WELVANIXInstrumentFacetProducer : InstrumentFacetProducer
        {
            private readonly WELVANIX _welvanix;

            public WELVANIXInstrumentFacetProducer(WELVANIX welvanix)
            {
                _welvanix = welvanix;
            }

            public override InstrumentIdentifier.Facet[] GetAvailableItems(InstrumentFacet facet,
                                                                                  IInstrumentFacetConsumer
                                                                                      instrumentFacetConsumer)
            {
                return _welvanix.GetAvailableItems(facet, instrumentFacetConsumer);
            }
        }

        #endregion

        private readonly WELVANIXInstrumentFacetProducer _instrumentFacetProducer;

        #endregion

        /// <summary>
        /// Every facet is bound to this adapter's Info and to the shared producer, so item requests
        /// for any level come back through GetAvailableItems.
        /// </summary>
        private InstrumentFacet CreateFacet(InstrumentIdentifier basis, string name, string namePlural, bool isInstrument)
        {
            return new InstrumentFacet(Info,
                                       name,
                                       namePlural,
                                       basis,
                                       _instrumentFacetProducer,
                                       isInstrument);
        }

        /// <summary>
        /// Before returning the facet for the next level, this starts loading the level named by
        /// basis so that its child list can fill in. One part loads that exchange and calls NoOp on
        /// its Contracts once it arrives; two parts load that contract and do the same with its
        /// Markets. An empty basis starts no load. A null result from either loader is ignored.
        /// </summary>
        public override InstrumentFacet GetInstrumentFacet(InstrumentIdentifier basis)
        {
            switch (basis.Count)
            {
                case 0:
                    {
                        break;
                    }
                case 1:
                    {
                        var loader = new ExchangeLoader(Host);
                        loader.ExchangeLoadComplete += delegate(ExchangeLoader poExchangeLoader, Exchange poExchange)
                        {
                            if (null != poExchange) poExchange.Contracts.NoOp();
                        };
                        loader.LoadExchange(basis[0].Identifier);
                        break;
                    }
                case 2:
                    {
                        var loader = new ContractLoader(Host);
                        loader.ContractLoadComplete += delegate(ContractLoader poContractLoader, Contract poContract)
                        {
                            if (null != poContract) poContract.Markets.NoOp();
                        };
                        loader.LoadContract(basis[0].Identifier, basis[1].Identifier);
                        break;
                    }
            }

            return GetInstrumentFacetInternal(basis);
        }

        /// <summary>
        /// The depth of basis picks the level being listed: depth 0 lists exchanges, 1 the
        /// contracts of an exchange, 2 the markets of a contract. Only markets are marked as
        /// instruments. Any deeper basis has no facet and gets null.
        /// </summary>
        private InstrumentFacet GetInstrumentFacetInternal(InstrumentIdentifier basis)
        {
            switch (basis.Count)
            {
                case 0:
                    return CreateFacet(basis, "Exchange", "Exchanges", false);
                case 1:
                    return CreateFacet(basis, "Contract", "Contracts", false);
                case 2:
                    return CreateFacet(basis, "Market", "Markets", true);
            }

            return null;
        }
        #endregion

        #region TraceConfiguration

        private static bool s_setupTraceConfigurationRunOnce;

        public static void SetupTraceConfiguration()
        {
            // Has to be run only once or TraceConfiguration.dll will throw an exception
            if (s_setupTraceConfigurationRunOnce) return;

            // Builds a detached configSection element whose attributes are the T4TraceConstants
            // values as invariant-culture strings, and passes it straight to the section handler's
            // Create.
            var doc = new XmlDocument();
            XmlElement elem = doc.CreateElement("configSection");

            elem.SetAttribute("Saving", (T4TraceConstants.Saving).ToString(CultureInfo.InvariantCulture));
            elem.SetAttribute("Path", (T4TraceConstants.Path).ToString(CultureInfo.InvariantCulture));
            elem.SetAttribute("MaxFileSize", (T4TraceConstants.MaxFileSize).ToString(CultureInfo.InvariantCulture));
            elem.SetAttribute("KeepDays", (T4TraceConstants.KeepDays).ToString(CultureInfo.InvariantCulture));
            elem.SetAttribute("MinFreeDiskSpace", (T4TraceConstants.MinFreeDiskSpace).ToString(CultureInfo.InvariantCulture));

            new TraceConfigurationSectionHandler().Create(null, null, elem);

            // The flag is set only after Create returns, so if Create throws the flag stays false
            // and the next call tries again.
            s_setupTraceConfigurationRunOnce = true;
        }

        #endregion

        #region ctor / Destructor

        /// <summary>
        /// Blocks the calling thread until the host has answered the login. The trace filters,
        /// facet producer, order queue, depth buffer and trace listener are set up before the Host
        /// exists. The InstrumentSubscriber is created only after a successful, connected login.
        /// </summary>
        public WELVANIX(AdapterInfo adapterInfo, WELVANIXConfig offlineConfig) : base(adapterInfo)
        {
            WeakReferenceTable = new WeakReferenceTable<WELVANIXAdapterInstrument>();
            FuturesSubscribed = new Dictionary<string, WeakReference<WELVANIXAdapterInstrument>>();
            OptionsNeedingFuture = new Dictionary<string, List<WeakReference<WELVANIXAdapterInstrument>>>();
            AttemptedFutures = new Dictionary<string, WeakReference<WELVANIXAdapterInstrument>>();

            // Each listener already registered gets a WELVANIXTraceFilter that wraps its current
            // filter.
            foreach (TraceListener trace in Trace.Listeners)
                trace.Filter = new WELVANIXTraceFilter(trace.Filter);

            _instrumentFacetProducer = new WELVANIXInstrumentFacetProducer(this);

            _queuedOrders = new Queue<WELVANIXQueueOrder>();

            // The configured update frequency becomes the DepthBuffer value through a plain enum
            // cast.
            DepthBuffer = (DepthBuffer)offlineConfig.PriceUpdateFrequency;

            AutoReconnect = true;

            SetupTraceConfiguration();

            _traceListener = new T4TraceListener();
            Trace.Listeners.Add(_traceListener);

            try
            {
                try
                {
                    _initialConnectionEvent = new AutoResetEvent(false);
                    Host = new Host(
                        (APIServerType)offlineConfig.ServerType,
                        offlineConfig.ApplicationID,
                        offlineConfig.LicenseID,
                        offlineConfig.Firm,
                        offlineConfig.UserID,
                        offlineConfig.Password);

                    Host.LoginSuccess += Host_LoginSuccess;
                    Host.LoginFailure += Host_LoginFailure;
                    Host.Notification += Host_Notification;

                    // Waits without a timeout for Host_LoginSuccess or Host_LoginFailure to set
                    // the event. Nulling the field afterwards switches both handlers to their
                    // reconnect behaviour for every later login event.
                    _initialConnectionEvent.WaitOne();
                    _initialConnectionEvent = null;

                    // If initialization process fails we need to abort things
                    if (null != _loginFailedReason)
                    {
                        Close();
                        Dispose();
                        throw new AdapterException("WELVANIX Authentication Failed: " + _loginFailedReason);
                    }

                    // Now we can configure Instrument Subscriber because the host has been initialized
                    if (Connected)
                    {
                        // Only a connected host gets an InstrumentSubscriber. Otherwise the Host
                        // is disposed and left null, which makes IsBasicCharting return true and
                        // makes Close skip host cleanup.
                        InstrumentSubscriber = new WELVANIXInstrumentSubscriber(this);
                    }
                    else
                    {
                        if (null != Host)
                        {
                            Host.Dispose();
                            Host = null;
                        }
                    }
                }
                catch (FormatException ex) // if License ID is improperly formed
                {
                    // A FormatException raised while parsing a Guid, detected by the Guid type
                    // name in its stack trace, is reported as a badly formed license ID. Any other
                    // FormatException is rethrown unchanged.
                    if (ex.StackTrace.Contains(typeof(Guid).FullName))
                        throw new AdapterException("License ID formatted incorrectly");

                    throw;
                }
            }
            catch
            {
                // Reached by every exception from the block above, including the AdapterException
                // for a failed login. The adapter is closed and disposed before the exception
                // propagates.
                Close();
                Dispose();
                throw;
            }
        }
        #endregion

        #region Host Events
        /// <summary>
        /// Important host notifications go to the info log and all others to the debug log, each
        /// tagged with the exchange and market IDs.
        /// </summary>
        private void Host_Notification(string psText, bool pbImportant, string psExchangeID, string psMarketID)
        {
            if (pbImportant)
            {
                _logger.InfoFormat(string.Format("{0} (ExchangeID: {1} MarketID: {2})", psText, psExchangeID, psMarketID));
            }
            else
            {
                _logger.DebugFormat(string.Format("{0} (ExchangeID: {1} MarketID: {2})", psText, psExchangeID, psMarketID));
            }
        }

        /// <summary>
        /// A reason outside the LoginResult enum is reported as plain Failure. The regex puts a
        /// space before each capital that follows any character and precedes a lowercase letter, so
        /// a value named AbcDef becomes Abc Def. During the first login the reason waits in
        /// _loginFailedReason for the constructor to throw. Later failures only mark instruments
        /// unavailable and orders stale.
        /// </summary>
        private void Host_LoginFailure(LoginResult penReason)
        {
            if (!EnumHelper.IsDefined(penReason))
                penReason = LoginResult.Failure;

            var r = new Regex(@"(?<=.)[A-Z](?=[a-z])");
            _loginFailedReason = r.Replace(penReason.ToString(), m => ' ' + m.Captures[0].Value);

            if (_initialConnectionEvent != null)
            {
                _initialConnectionEvent.Set();
            }
            else
            {
                // WELVANIX automatically reconnects after disconnection. If login fails, we notify clients that
                // the instruments are temporarily disconnected (in case this situation lasts long enough to
                // mark the instruments as disconnected) and that the list of orders is potentially stale (since
                // data may well have changed while we were disconnected).
                SetInstrumentDiscoveryState(true);
                SetOrdersStale(true);
            }
        }

        /// <summary>
        /// The first successful login wires the account-list and market-data events, marks the
        /// adapter connected and releases the constructor. A success after a reconnect only
        /// reverses what Host_LoginFailure set.
        /// </summary>
        private void Host_LoginSuccess()
        {
            if (_initialConnectionEvent == null)
            {
                // See Host_LoginFailure for comments about this block
                SetInstrumentDiscoveryState(false);
                SetOrdersStale(false);
            }
            else
            {
                _logger.DebugFormat("Authentication Successful");
                _accounts = Host.Accounts;
                // When the host's account list is already complete, its handler is run directly
                // rather than waiting for a completion event.
                if (_accounts.Complete) Accounts_AccountListComplete(Host.Accounts);

                _accounts.AccountListComplete += Accounts_AccountListComplete;
                _accounts.OrderFill += Accounts_OrderFill;
                _accounts.OrderUpdate += Accounts_OrderUpdate;
                Host.MarketData.MarketRFQ += MarketData_MarketRFQ;

                Connected = true;
                DisconnectReason = AdapterDisconnectReason.Normal;

                _initialConnectionEvent.Set();
            }
        }

        /// <summary>
        /// Sets or clears IsStale on every GK3 order of every instrument. While an order is stale,
        /// its next broker update makes GetOrAddOrder resynchronise fills, status, quantity and
        /// prices instead of returning the order unchanged.
        /// </summary>
        private void SetOrdersStale(bool stale)
        {
            foreach (WELVANIXAdapterInstrument instrument in Instruments.Values)
            {
                ReadOnlyDictionary<OrderID, BRINENOR.CALRAREN.Order> orders = instrument.Instrument.Orders;
                foreach (BRINENOR.CALRAREN.Order order in orders.Values)
                    order.IsStale = stale;
            }
        }

        /// <summary>
        /// Losing the connection moves only Discovered instruments to Unavailable. Regaining it
        /// moves only Unavailable instruments back to Discovered, and only those that already have
        /// a Market. Instruments in any other state are left alone.
        /// </summary>
        private void SetInstrumentDiscoveryState(bool unavailable)
        {
            if (unavailable)
            {
                // If we've lost the connection, set all "Discovered" instruments to "Unavailable" state
                foreach (WELVANIXAdapterInstrument adapterInstrument in Instruments.Values)
                {
                    WELVANIXAdapterInstrument instrument = adapterInstrument;
                    if (instrument.DiscoveryState == DiscoveryState.Discovered)
                        instrument.DiscoveryState = DiscoveryState.Unavailable;
                }
            }
            else
            {
                // If we've regained the connection, set all "Unavailable" instruments that have Market data
                // back to "Discovered".
                foreach (WELVANIXAdapterInstrument adapterInstrument in Instruments.Values)
                {
                    WELVANIXAdapterInstrument instrument = adapterInstrument;
                    if (instrument.DiscoveryState == DiscoveryState.Unavailable && instrument.Market != null)
                        instrument.DiscoveryState = DiscoveryState.Discovered;
                }
            }
        }

        /// <summary>
        /// Converts one broker trade into GK3 fill data. The trade's tick count is turned into a
        /// price against the order's market, and its volume is cast to uint.
        /// </summary>
        private static FillData TradeToFillData(Order welvanixOrder, BRINENOR.CALRAREN.Order order, Order.Trade poTrade, WELVANIXAdapterInstrument instrument)
        {
            return new FillData(
                 order,
                 poTrade.TradeID,
                 poTrade.Time,
                 (uint)poTrade.Volume,
                 instrument.GetPrice(poTrade.Ticks, welvanixOrder.Market));
        }

        /// <summary>
        /// Unknown price types map to (OrderType)(-1), a value outside the named members, instead
        /// of throwing.
        /// </summary>
        private static OrderType PriceTypeToOrderType(PriceType priceType)
        {
            switch (priceType)
            {
                case PriceType.Limit:
                    return OrderType.Limit;
                case PriceType.Market:
                    return OrderType.Market;
                case PriceType.Stop:
                    return OrderType.Stop;
                case PriceType.StopLimit:
                    return OrderType.StopLimit;
                default:
                    return (OrderType)(-1);
            }
        }

        /// <summary>
        /// Replays the first fillCount trades of the broker order as one batch, with the order's
        /// working volume as the residual. Nothing happens when the broker reports no trades at
        /// all. When trades exist, fillCount must not exceed their number or the indexing throws. A
        /// fillCount of 0 still sends an empty batch.
        /// </summary>
        private void UpdateFills(Order welvanixOrder, BRINENOR.CALRAREN.Order gkOrder, WELVANIXAdapterInstrument adapterInstrument, int fillCount)
        {
            if (welvanixOrder.Trades.Trades.Count == 0)
                return;

            var fills = new FillData[fillCount];
            Order.TradeData.TradeList trades = welvanixOrder.Trades.Trades;
            for (int i = 0; i < fillCount; i++)
                fills[i] = TradeToFillData(welvanixOrder, gkOrder, trades[i], adapterInstrument);
            gkOrder.ProcessFills(fills, (uint)welvanixOrder.WorkingVolume);
        }

        private void GetOrAddOrder(Order welvanixOrder, int fillCount)
        {
            WELVANIXAdapterInstrument _;
            GetOrAddOrder(welvanixOrder, fillCount, out _);
        }

        /// <summary>
        /// Finds or creates the GK3 order for a broker order, keyed by UniqueID in
        /// OrderMapWELVANIX2GK. It returns null when the core is inactive, when the market yields
        /// no adapter instrument or instrument, or when the order is discarded as completed or not
        /// yet accepted. NotFiniteNumberException is used only as an internal signal: thrown in the
        /// add path, it is caught at the bottom and turned into a null result.
        /// </summary>
        private BRINENOR.CALRAREN.Order GetOrAddOrder(Order welvanixOrder, int fillCount, out WELVANIXAdapterInstrument adapterInstrument)
        {
            if (!Core.IsActive)
            {
                adapterInstrument = null;
                return null;
            }

            var myAdapterInstrument = adapterInstrument = GetOrAddAdapterInstrument(welvanixOrder.Market);
            if (myAdapterInstrument == null) return null;

            var instrument = myAdapterInstrument.Instrument;
            if (instrument == null) return null;

            var limitPrice = myAdapterInstrument.GetPrice(welvanixOrder.CurrentLimitTicks, welvanixOrder.Market);
            var stopPrice = myAdapterInstrument.GetPrice(welvanixOrder.CurrentStopTicks, welvanixOrder.Market);

            try
            {
                return OrderMapWELVANIX2GK.AddOrUpdate(welvanixOrder.UniqueID,
                   _ =>
                   {
                       bool isOrderDead = welvanixOrder.Status == OrderStatus.Dead;
                       // A live order with zero current volume is treated as completed and
                       // discarded. A dead one continues, so it can still be recorded.
                       if (welvanixOrder.CurrentVolume == 0 && !isOrderDead)
                       {
                           throw new NotFiniteNumberException();// completed order
                       }
                       var account = new BRINENOR.CALRAREN.Account(welvanixOrder.AccountID, welvanixOrder.AccountNumber);
                       Side initialSide;
                       switch (welvanixOrder.BuySell)
                       {
                           case BuySell.Buy:
                               initialSide = Side.Buy;
                               break;
                           case BuySell.Sell:
                               initialSide = Side.Sell;
                               break;
                           default:
                               initialSide = Side.None;
                               break;
                       }
                       uint orderQty = (uint)welvanixOrder.CurrentVolume;
                       // Only a dead order reaches this point with zero volume. If it also has no
                       // fills, its quantity is forced to 1. For example, a dead order with
                       // CurrentVolume 0 and TotalFillVolume 0 is created with quantity 1, while
                       // one with TotalFillVolume 2 keeps quantity 0.
                       if (welvanixOrder.TotalFillVolume == 0 && orderQty == 0) orderQty = 1;
                       uint workingQty = (uint)welvanixOrder.WorkingVolume;
                       TimeInForce timeAtTimeOfSubmission;
                       OrderType orderTypeAtTimeOfSubmission = PriceTypeToOrderType(welvanixOrder.PriceType);
                       switch (welvanixOrder.TimeType)
                       {
                           case TimeType.Day:
                               timeAtTimeOfSubmission = TimeInForce.Day;
                               break;
                           case TimeType.GTC:
                               timeAtTimeOfSubmission = TimeInForce.GoodTillCanceled;
                               break;
                           default:
                               // TimeType values other than Day and GTC become (TimeInForce)(-1).
                               timeAtTimeOfSubmission = (TimeInForce)(-1);
                               break;
                       }
                       if (welvanixOrder.TotalFillVolume == 0 && (welvanixOrder.Status == OrderStatus.Pending || welvanixOrder.Status == OrderStatus.Received))
                       {
                           // If an order has not been filled, and it is not accepted by WELVANIX,
                           // it will come back to us missing critical properties like limit, and it appears to us as a filled order
                           // Create a fake exception to cause us to discard it as if it were a filled order
                           throw new NotFiniteNumberException();
                       }
                       var status = GetOrderStatus(welvanixOrder);
                       var entry = welvanixOrder.SubmitTime;
                       BRINENOR.CALRAREN.Order order;
                       try
                       {
                           order = new BRINENOR.CALRAREN.Order(
                           welvanixOrder.UniqueID,
                           entry,
                           instrument,
                           account,
                           initialSide,
                           orderTypeAtTimeOfSubmission,
                           status,
                           orderQty,
                           workingQty,
                           limitPrice,
                           stopPrice,
                           timeAtTimeOfSubmission,
                           OrderSource.Api);
                       }
                       catch (InvalidOperationException)
                       {
                           // An InvalidOperationException from the Order constructor is handled
                           // like a fully filled order, so the result is null.
                           throw new NotFiniteNumberException(); // Totally filled order
                       }
                       // The order is attached to the instrument and entered in the map before its
                       // earlier trades are replayed.
                       instrument.AddOrder(order, true);
                       OrderMapWELVANIX2GK.TryAdd(welvanixOrder.UniqueID, order);
                       UpdateFills(welvanixOrder, order, myAdapterInstrument, fillCount);
                       return order;
                   },
                   (_, gkOrder) =>
                   {
                       if (gkOrder == null) throw new InvalidOperationException("OrderMapWELVANIX2GK contained a null value");  // likely programmer error - should never hit here

                       // Known orders that are not stale are returned untouched, so an ordinary
                       // update costs only a lookup. Everything below runs only for orders marked
                       // stale by Host_LoginFailure.
                       if (!gkOrder.IsStale) return gkOrder;

                       var oldStatus = gkOrder.SimpleStatus;
                       var newStatus = GetOrderStatus(welvanixOrder);
                       var account = welvanixOrder.Account;
                       if (account == null) throw new InvalidOperationException("welvanixOrder.Account returned null");

                       // If the broker account has not finished loading, this thread blocks inside
                       // the update delegate until AccountComplete pulses the monitor. Because the
                       // lock is taken before Subscribe, a handler running on another thread waits
                       // until Wait releases the lock, so its pulse is not missed. pulsed is the
                       // lock-taken flag, so Exit runs only if Enter succeeded.
                       if (!account.Complete)
                       {
                           // Wait for the WELVANIX AccountList to finish loading older orders
                           var wait = new object();
                           account.AccountComplete += delegate
                           {
                               lock (wait)
                                   Monitor.Pulse(wait);
                           };
                           var pulsed = false;
                           try
                           {
                               Monitor.Enter(wait, ref pulsed);
                               account.Subscribe(false);
                               Monitor.Wait(wait);
                           }
                           finally
                           {
                               if (pulsed)
                                   Monitor.Exit(wait);
                           }
                       }

                       UpdateFills(welvanixOrder, gkOrder, myAdapterInstrument, fillCount);

                       // Status, working quantity and prices are pushed to the GK3 order only when
                       // they differ from the broker's values. IsStale is cleared last.
                       if (oldStatus != newStatus)
                           gkOrder.UpdateStatus(DateTime.Now, newStatus);

                       if (gkOrder.WorkingQuantity != welvanixOrder.WorkingVolume
                               || gkOrder.LimitPrice != limitPrice || gkOrder.StopPrice != stopPrice)
                       {
                           gkOrder.Update(DateTime.Now, (uint)welvanixOrder.WorkingVolume, limitPrice, stopPrice);
                       }

                       gkOrder.IsStale = false;

                       return gkOrder;
                   });
            }
            catch (NotFiniteNumberException)
            {
                return null;
            }
        }

        private WELVANIXAdapterInstrument GetOrAddAdapterInstrument(Market welvanixMarket)
        {
            bool isNew;
            return GetOrAddAdapterInstrument(welvanixMarket, out isNew);
        }

        /// <summary>
        /// Polls every 10 ms, up to 100 times (about one second), for the market's Contract to be
        /// set. If it never appears, the result is null with isNew false. The lookup itself runs
        /// synchronously on the adapter's context. A new identifier gets a fresh adapter
        /// instrument. An existing instrument keeps its adapter instrument, or gets one attached if
        /// it has none, and in both cases isNew is false.
        /// </summary>
        private WELVANIXAdapterInstrument GetOrAddAdapterInstrument(Market welvanixMarket, out bool isNew)
        {
            var tries = 0;
            while (welvanixMarket.Contract == null)
            {
                if (tries == 100)
                {
                    isNew = false;
                    return null;
                }

                Thread.Sleep(10);
                ++tries;
            }

            var myIsNew = true;
            var adapterInstrument = SynchroneInvokeHelper.SendOrExecute(this, () =>
            {
                WELVANIXAdapterInstrument adapterInstrument1 = null;
                var identifier1 = welvanixMarket.GetIdentifier();
                Info.AddOrUpdateInstrument(identifier1,
                                           instrument1 => adapterInstrument1 = _CreateAdapterInstrument(instrument1, welvanixMarket),
                                           instrument1 =>
                                           {
                                               myIsNew = false;
                                               adapterInstrument1 = (WELVANIXAdapterInstrument)instrument1.AdapterInstrument;
                                               if (adapterInstrument1 == null)
                                               {
                                                   instrument1.AdapterInstrument = adapterInstrument1 = _CreateAdapterInstrument(instrument1, welvanixMarket);
                                               }
                                           });
                return adapterInstrument1;
            });
            isNew = myIsNew;
            return adapterInstrument;
        }

        /// <summary>
        /// Each adapter instrument made here is also stored in Instruments under the market
        /// identifier, replacing any earlier entry with that key. Close_Internal disposes whatever
        /// that table holds.
        /// </summary>
        private WELVANIXAdapterInstrument _CreateAdapterInstrument(IInstrumentAdapter instrumentAdapter, Market welvanixMarket)
        {
            var adapterInstrument = new WELVANIXAdapterInstrument(this, instrumentAdapter, welvanixMarket);
            Instruments[welvanixMarket.GetIdentifier()] = adapterInstrument;
            return adapterInstrument;
        }

        public static SimpleOrderStatus GetOrderStatus(Order order)
        {
            return GetOrderStatus(order.Status);
        }

        /// <summary>
        /// Closed counts as Cancelled. Every status not listed, such as Pending, Received or Dead,
        /// becomes None.
        /// </summary>
        public static SimpleOrderStatus GetOrderStatus(OrderStatus orderStatus)
        {
            switch (orderStatus)
            {
                case OrderStatus.Open:
                    return SimpleOrderStatus.Active;
                case OrderStatus.Filled:
                    return SimpleOrderStatus.Filled;
                case OrderStatus.Closed:
                    return SimpleOrderStatus.Cancelled;
                case OrderStatus.Suspended:
                    return SimpleOrderStatus.Suspended;
                default:
                    return SimpleOrderStatus.None;
            }
        }

        /// <summary>
        /// Static, so the map is shared by every WELVANIX instance and keyed by the broker's order
        /// UniqueID.
        /// </summary>
        public static readonly ConcurrentDictionary<string, BRINENOR.CALRAREN.Order> OrderMapWELVANIX2GK = new ConcurrentDictionary<string, BRINENOR.CALRAREN.Order>();

        /// <summary>
        /// Orders that still have a response pending are skipped. The rest become OrderUpdate
        /// objects, reused from the pool where possible. The whole batch is then processed on the
        /// adapter's context.
        /// </summary>
        private void Accounts_OrderUpdate(Account poAccount, Position poPosition, OrderList.UpdateList poOrders)
        {
            var orderUpdates = new List<OrderUpdate>(poOrders.Count);

            foreach (Order order in poOrders)
            {
                if (order.ResponsePending == ResponsePending.None)
                {
                    OrderUpdate orderUpdate;
                    if (_availableOrderUpdateInstances.TryTake(out orderUpdate))
                    {
                        orderUpdate.ResetFromOrder(order);
                    }
                    else
                    {
                        orderUpdate = new OrderUpdate(order);
                    }
                    orderUpdates.Add(orderUpdate);
                }
            }
            SynchroneInvokeHelper.PostOrExecute(
            this,
            () =>
                {
                    // If the adapter info is gone by the time the posted work runs, the whole
                    // batch is dropped.
                    if (Info == null) return;
                    foreach (var update in orderUpdates)
                    {
                        WELVANIXAdapterInstrument adapterInstrument;
                        // GetOrAddOrder both looks up the GK3 order and creates it for an unseen
                        // order. A null result means the update has nothing to attach to.
                        var gkOrder = update.LocalOrder = GetOrAddOrder(update.WELVANIXOrder, update.FillCount, out adapterInstrument);

                        if (gkOrder == null)
                        {
                            _logger.DebugFormat("Tossing out {0} update for order {1} (Could not get GK3 order)",
                                               update.Change, update.WELVANIXOrder.UniqueID);
                            continue;
                        }

                        update.Instrument = adapterInstrument;

                        _logger.DebugFormat("Processing {0} update for order {1}",
                                           update.Change, update.WELVANIXOrder.UniqueID);

                        // For an order with a pending cancel-replace, only the outcome of the
                        // cancel matters. A Pull applies the queued quantity and price and removes
                        // the old broker ID from the map; the replacement is then sent, or queued
                        // if the window is full. PullFail and PullReject report the change as
                        // failed or rejected. Every other update for that order is skipped by the
                        // continue.
                        if (OrderMapWELVANIX2GK.TryGetValue(update.WELVANIXOrder.UniqueID, out gkOrder))
                        {
                            WELVANIXQueueOrder welvanixQueueOrder;
                            if (_cancelReplaceOrders.TryGetValue(gkOrder, out welvanixQueueOrder))
                            {
                                switch (update.Change)
                                {
                                    case OrderChange.Pull:
                                        gkOrder.Update(DateTime.Now, welvanixQueueOrder.Qty, welvanixQueueOrder.Price);
                                        OrderMapWELVANIX2GK.TryRemove(update.WELVANIXOrder.UniqueID);
                                        _cancelReplaceOrders.Remove(gkOrder);
                                        if (_ordersSentPerSecond > orderPerSecondCapacity)
                                        {
                                            _queuedOrders.Enqueue(welvanixQueueOrder);
                                        }
                                        else
                                        {
                                            welvanixQueueOrder.Instrument.CancelReplaceNewOrder(gkOrder);
                                        }
                                        break;
                                    case OrderChange.PullFail:
                                        _cancelReplaceOrders.Remove(gkOrder);
                                        Order_RevisionFailed(update);
                                        break;
                                    case OrderChange.PullReject:
                                        _cancelReplaceOrders.Remove(gkOrder);
                                        Order_RevisionRejected(update);
                                        break;
                                }
                                // modify orders will come back as a change update and a canceled order, we will discard the cancel and wait for the new order
                                continue;
                            }
                        }
                        // The remaining updates go to the Order_* handlers. NewActive and
                        // NewArrival both count as a successful submission. A change value not
                        // listed here causes no action.
                        switch (update.Change)
                        {
                            case OrderChange.NewActive:
                                Order_SubmissionSuccess(update);
                                break;
                            case OrderChange.NewArrival:
                                Order_SubmissionSuccess(update);
                                break;
                            case OrderChange.NewRiskReject:
                                Order_SubmissionRiskRejected(update);
                                break;
                            case OrderChange.NewFail:
                                Order_SubmissionFailed(update);
                                break;
                            case OrderChange.NewReject:
                                Order_SubmissionRejected(update);
                                break;
                            case OrderChange.Pull:
                                Order_PullSuccess(update);
                                break;
                            case OrderChange.PullFail:
                                Order_PullFailed(update);
                                break;
                            case OrderChange.PullReject:
                                Order_PullRejected(update);
                                break;
                            case OrderChange.RevisionAct:
                                Order_RevisionSuccess(update);
                                break;
                            case OrderChange.RevisionRisk:
                                Order_RevisionRiskFailed(update);
                                break;
                            case OrderChange.RevisionFail:
                                Order_RevisionFailed(update);
                                break;
                            case OrderChange.RevisionReject:
                                Order_RevisionRejected(update);
                                break;
                            case OrderChange.TradeUpdate:
                                Order_TradeComplete(update);
                                break;
                        }

                        // Only updates that reach this point go back to the pool; updates skipped
                        // by continue above are not added back.
                        _availableOrderUpdateInstances.Add(update);
                    }
                }

                );
        }

        /// <summary>
        /// Each handler below turns one OrderChange into a transition on the GK3 order, using the
        /// broker's status detail as the reason text.
        /// </summary>
        private static void Order_SubmissionSuccess(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoSubmitted();
        }

        private static void Order_SubmissionRiskRejected(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                GetOrderStatus(ou.WELVANIXOrder),
                OrderAction.Submission,
                ou.StatusDetail);
        }

        private static void Order_SubmissionFailed(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                GetOrderStatus(ou.WELVANIXOrder),
                OrderAction.Submission,
                ou.StatusDetail);
        }

        private static void Order_SubmissionRejected(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoRejected(ou.StatusDetail);
        }

        /// <summary>
        /// An empty StatusDetail means the pull succeeded and the order is deleted. Any other text
        /// is treated as a rejection reason.
        /// </summary>
        private static void Order_PullSuccess(OrderUpdate ou)
        {
            BRINENOR.CALRAREN.Order localOrder = ou.LocalOrder;
            string rejectReason = ou.StatusDetail;
            if (rejectReason == "")
            {
                localOrder.DoDeleted();
            }
            else
            {
                localOrder.DoRejected(rejectReason);
            }
        }

        private static void Order_PullFailed(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                GetOrderStatus(ou.WELVANIXOrder),
                OrderAction.Deletion,
                ou.StatusDetail);
        }

        private static void Order_PullRejected(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                GetOrderStatus(ou.WELVANIXOrder),
                OrderAction.Deletion,
                ou.StatusDetail);
        }

        /// <summary>
        /// Applies a confirmed revision. The stop price comes from the update only for Stop and
        /// StopLimit orders and is empty otherwise. DoUpdated receives each new value followed by
        /// the order's current value, for quantity, working quantity, limit price and stop price.
        /// </summary>
        private static void Order_RevisionSuccess(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            var instrument = ou.Instrument;
            Price newStopPrice;
            switch (ou.WELVANIXOrder.PriceType)
            {
                case PriceType.StopLimit:
                case PriceType.Stop:
                {
                    newStopPrice = instrument.GetPrice(ou.CurrentStopTicks, ou.WELVANIXOrder.Market);
                    break;
                }
                default:
                {
                    newStopPrice = Price.Empty;
                    break;
                }
            }

            localOrder.DoUpdated((uint)ou.CurrentVolume, localOrder.BaseQuantity, (uint)ou.WorkingVolume, localOrder.WorkingQuantity,
                                 instrument.GetPrice(ou.CurrentLimitTicks, ou.WELVANIXOrder.Market), localOrder.LimitPrice,
                                 newStopPrice, localOrder.StopPrice);
        }

        /// <summary>
        /// The revision handlers report the status carried on the update itself. The submission and
        /// pull handlers instead derive the status from the broker order.
        /// </summary>
        private static void Order_RevisionRiskFailed(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                ou.SimpleStatus,
                OrderAction.Update,
                ou.StatusDetail);
        }

        private static void Order_RevisionFailed(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                ou.SimpleStatus,
                OrderAction.Update,
                ou.StatusDetail);
        }

        private static void Order_RevisionRejected(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            localOrder.DoActionRejected(
                ou.SimpleStatus,
                OrderAction.Update,
                ou.StatusDetail);
        }

        /// <summary>
        /// A trade changes only the submission state here. The fill quantities arrive separately
        /// through Accounts_OrderFill.
        /// </summary>
        private static void Order_TradeComplete(OrderUpdate ou)
        {
            var localOrder = ou.LocalOrder;
            if (localOrder.Status == BRINENOR.CALRAREN.Enumeration.OrderStatus.PendingSubmission)
            {
                // First successful trade yields a NewActive message, so if none was sent yet we send it here
                localOrder.DoSubmitted();
            }
        }

        /// <summary>
        /// The trade count is read before posting. If GetOrAddOrder creates or resynchronises the
        /// order, it replays all trades but one, and the trade passed in is applied on its own. For
        /// an order with 3 trades, trades[0] and trades[1] go through UpdateFills, and poTrade goes
        /// through ProcessFill with its residual volume.
        /// </summary>
        private void Accounts_OrderFill(Account poAccount, Position poPosition, Order poOrder, Order.Trade poTrade)
        {
            int tradesToPreprocess = poOrder.Trades.Trades.Count - 1;
            SynchroneInvokeHelper.PostOrExecute(
                this,
                () =>
                {
                    WELVANIXAdapterInstrument adapterInstrument;
                    BRINENOR.CALRAREN.Order localOrder = GetOrAddOrder(poOrder, tradesToPreprocess, out adapterInstrument);

                    if (localOrder != null)
                    {
                        var fill = TradeToFillData(poOrder, localOrder, poTrade, adapterInstrument);
                        localOrder.ProcessFill(fill, (uint)poTrade.ResidualVolume);
                    }
                });
        }

        private static BRINENOR.CALRAREN.Account ToGKAccount(Account acct) => new BRINENOR.CALRAREN.Account(acct.AccountID, acct.AccountNumber);

        /// <summary>
        /// Publishes the broker accounts as GK3 accounts and then subscribes each one. Its
        /// AccountComplete handler later loads that account's existing orders.
        /// </summary>
        private void Accounts_AccountListComplete(AccountList poAccounts)
        {
            Accounts = poAccounts.Cast<Account>()
                                 .Select(ToGKAccount)
                                 .ToArray(poAccounts.Count);

            foreach (Account poAccount in poAccounts)
            {
                poAccount.AccountComplete += account_AccountComplete;
                poAccount.Subscribe(false);//true means all position orders then all trades; false is all position orders then all position trades.                           
            }
        }

        /// <summary>
        /// Collects every order across the account's positions, with its trade count, on the
        /// calling thread, then creates GK3 orders on the adapter's context. Orders with neither
        /// fills nor working volume are skipped, as are those whose last change was Pull or
        /// NewReject. Each remaining order has all its trades replayed. An account with no orders
        /// posts nothing.
        /// </summary>
        private void account_AccountComplete(Account poAccount)
        {
            var orderDatas = poAccount.Positions.Cast<Position>()
                                                .SelectMany(position => position.Orders.Cast<Order>(),
                                                            (position, order) => new { order.Trades.Trades.Count, Order = order })
                                                .Select(a => new
                                                {
                                                    Order = a.Order,
                                                    FillCount = a.Count
                                                })
                                                .ToArray();

            if (orderDatas.Length == 0) return;

            SynchroneInvokeHelper.PostOrExecute(
                this,
                () =>
                {
                    var orders = orderDatas
                                .Select(orderData => new
                                {
                                    orderData,
                                    order = orderData.Order
                                })
                                .Select(a => new
                                {
                                    a,
                                    change = a.order.Change
                                })
                                .Where(x => (x.a.order.TotalFillVolume != 0 || x.a.order.WorkingVolume != 0) && x.change != OrderChange.Pull && x.change != OrderChange.NewReject)
                                .Select(x => x.a.orderData);

                    foreach (var orderData in orders)
                    {
                        if (_closeRequested) return;
                        GetOrAddOrder(orderData.Order, orderData.FillCount);
                    }
                });
        }
        #region Exchanges_ExchangeListComplete
        /// <summary>
        /// Runs when the host's exchange list completes. It pushes the permitted exchanges as root
        /// items, marks the root level complete even when the list is empty, and then unsubscribes
        /// itself.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        public void Exchanges_ExchangeListComplete(ExchangeList poExchangeList)
        {
            InstrumentFacet root = GetInstrumentFacetInternal(new InstrumentIdentifier());
            if (poExchangeList.Count > 0)
            {
                IEnumerable<InstrumentIdentifier.Facet> items =
                    poExchangeList.GetSortedList()
                        .Cast<Exchange>()
                        .Where(exchange => exchange.HasPermission)
                        .Select(exchange => exchange.GetFacetItem());

                _instrumentFacetProducer.Produce(root, items.ToArray());
            }

            _instrumentFacetProducer.Completed(root);
            poExchangeList.ExchangeListComplete -= Exchanges_ExchangeListComplete;
        }
        #endregion

        #region Contracts_ContractListComplete
        /// <summary>
        /// Same pattern for one exchange's contracts. The facet identifier is rebuilt from the
        /// list's exchange so the results reach that level's consumer. Contracts are not filtered
        /// by permission.
        /// </summary>
        public void Contracts_ContractListComplete(ContractList poContractList)
        {
            var identifier = new InstrumentIdentifier(
                AdapterName,
                new[] { poContractList.Exchange.GetFacetItem() });

            InstrumentFacet facet = GetInstrumentFacetInternal(identifier);
            if (poContractList.Count > 0)
            {
                IEnumerable<InstrumentIdentifier.Facet> items =
                    poContractList.GetSortedList()
                        .Cast<Contract>()
                        .Select(contract => contract.GetFacetItem());

                _instrumentFacetProducer.Produce(facet, items.ToArray());
            }

            _instrumentFacetProducer.Completed(facet);
            poContractList.ContractListComplete -= Contracts_ContractListComplete;
        }
        #endregion

        #region Markets_MarketListComplete
        /// <summary>
        /// Same pattern for one contract's markets. The exchange and contract are looked up again
        /// by the IDs on the list to rebuild the two-part identifier.
        /// </summary>
        public void Markets_MarketListComplete(MarketList poMarketList)
        {
            Exchange exchange = Exchanges[poMarketList.ExchangeID];

            var identifier = new InstrumentIdentifier(
                AdapterName,
                new[] { exchange.GetFacetItem(), exchange.Contracts[poMarketList.ContractID].GetFacetItem() });

            InstrumentFacet facet = GetInstrumentFacetInternal(identifier);
            if (poMarketList.Count > 0)
            {
                IEnumerable<InstrumentIdentifier.Facet> items =
                    poMarketList.GetSortedList()
                        .Cast<Market>()
                        .Select(market => market.GetFacetItem());

                _instrumentFacetProducer.Produce(facet, items.ToArray());
            }

            _instrumentFacetProducer.Completed(facet);
            poMarketList.MarketListComplete -= Markets_MarketListComplete;
        }
        #endregion

        #region Close
        /// <summary>
        /// Sets _closeRequested first so posted account loading stops, then runs the shutdown
        /// synchronously on the adapter's context. A ThreadAbortException raised meanwhile is
        /// reset, so the calling thread keeps running.
        /// </summary>
        public override void Close()
        {
            try
            {
                _closeRequested = true;
                SynchroneInvokeHelper.SendOrExecute(this, Close_Internal);
            }
            catch (ThreadAbortException)
            {
                Thread.ResetAbort();
            }
        }

        private void Close_Internal()
        {
            OnClosing(Info.ToEventArgs());

            // The loop ends only once Instruments is empty, so each Dispose has to remove its own
            // entry from the table.
            while (Instruments.Count > 0)
                Instruments.First().Value.Dispose();

            if (InstrumentSubscriber != null)
            {
                InstrumentSubscriber.Dispose();
                InstrumentSubscriber = null;
            }

            if (_traceListener != null)
            {
                Trace.Listeners.Remove(_traceListener);
                _traceListener.Dispose();
                _traceListener = null;
            }

            // Every handler attached at login is detached before the host is disposed. Errors from
            // Host.Dispose are swallowed, so Host is still nulled and Connected still cleared.
            if (Host != null)
            {
                if (_accounts != null)
                {
                    foreach (Account account in _accounts)
                        account.AccountComplete -= account_AccountComplete;
                    _accounts.AccountListComplete -= Accounts_AccountListComplete;
                    _accounts.OrderFill -= Accounts_OrderFill;
                    _accounts.OrderUpdate -= Accounts_OrderUpdate;
                    _accounts = null;
                }

                Host.LoginSuccess -= Host_LoginSuccess;
                Host.LoginFailure -= Host_LoginFailure;
                Host.Notification -= Host_Notification;
                Host.MarketData.MarketRFQ -= MarketData_MarketRFQ;

                try
                {
                    Host.Dispose();
                }
                catch
                {
                    // ignored
                }
                Host = null;
            }

            Connected = false;
        }
        #endregion

        /// <summary>
        /// The cap is 500 instruments for charting-role users and 2500 for others. Going over the
        /// cap only logs an error, at most once every 5 seconds, and the instrument is still
        /// created. The check is strict, so with a 500 cap the message first appears when 501
        /// instruments already exist.
        /// </summary>
        protected override WELVANIXAdapterInstrument CreateAdapterInstrument(IInstrumentAdapter instrument)
        {
            var maxInstrumentsToAllow = IsBasicCharting() ? 500 : 2500;
            if (Instruments.Count > maxInstrumentsToAllow)
            {
                var now = DateTime.Now;
                if (_nextExceededInstrumentLimitErrorMessageLogTime <= now)
                {
                    _logger.ErrorFormat("You have exceeded the maximum number of WELVANIX instruments allowed: {0}", maxInstrumentsToAllow);
                    // Only log this message at most every 5 seconds
                    _nextExceededInstrumentLimitErrorMessageLogTime = now + TimeSpan.FromSeconds(5);
                }
            }
            return new WELVANIXAdapterInstrument(this, instrument);
        }

        #region AccountList
        private AccountList _accounts;

        private string _loginFailedReason;


        #endregion


        /// <summary>
        /// Starts a market load whose result is handled by marketLoader_MarketLoadComplete.
        /// </summary>
        public void BeginOpenMarket(string exchangeID, string contractID, string marketID)
        {
            var marketLoader = new MarketLoader(Host);
            marketLoader.MarketLoadComplete += marketLoader_MarketLoadComplete;
            marketLoader.LoadMarket(exchangeID, contractID, marketID);
        }

        /// <summary>
        /// A null market means the requested market could not be loaded. If its ID is recorded in
        /// AttemptedFutures and that instrument is still alive, the instrument is told through
        /// OnUnderlyingNotFound. A loaded market is registered, and an instrument that already
        /// existed gets the fresh Market object.
        /// </summary>
        private void marketLoader_MarketLoadComplete(MarketLoader poMarketLoader, Market poMarket)
        {
            SynchroneInvokeHelper.PostOrExecute(this, () =>
            {
                // Can be null if our instrument was not a valid one
                if (poMarket == null)
                {
                    WeakReference<WELVANIXAdapterInstrument> weak;
                    if (!AttemptedFutures.TryGetValue(poMarketLoader.MarketID, out weak)) return;
                    WELVANIXAdapterInstrument adapterInstrument = weak.Target;
                    if (adapterInstrument != null) adapterInstrument.OnUnderlyingNotFound();
                }
                else
                {
                    bool isNew;
                    WELVANIXAdapterInstrument adapterInstrument = GetOrAddAdapterInstrument(poMarket, out isNew);
                    if (!isNew && adapterInstrument != null) adapterInstrument.Market = poMarket;
                }
            });
        }

        /// <summary>
        /// Answers with whatever the list already holds, while leaving the matching list-complete
        /// handler subscribed so the producer is also fed when loading finishes. The before
        /// delegate detects a completion raised after subscribing. If the list is complete and that
        /// delegate ran, the handler has already produced the items, so an empty array is returned.
        /// If the list is complete but no event fired, the handler is removed and the current list
        /// is returned directly.
        /// </summary>
        public InstrumentIdentifier.Facet[] GetAvailableItems(InstrumentFacet facet, IInstrumentFacetConsumer instrumentFacetConsumer)
        {
            InstrumentIdentifier basis = facet.Basis;
            bool triggered = false;
            IEnumerable<InstrumentIdentifier.Facet> sortedList;

            if (basis.Count == 0)
            {
                ExchangeList.ExchangeListCompleteEventHandler before = delegate { triggered = true; };

                Exchanges.ExchangeListComplete += before;
                Exchanges.ExchangeListComplete += Exchanges_ExchangeListComplete;

                // If ExchangeListComplete was already called, we no longer need to continue here
                if (Exchanges.Complete)
                {
                    Exchanges.ExchangeListComplete -= Exchanges_ExchangeListComplete;
                    // The barrier makes a write to triggered from another thread visible before it
                    // is read here.
                    Thread.MemoryBarrier();
                    if (triggered)
                        return new InstrumentIdentifier.Facet[0];
                }

                Exchanges.ExchangeListComplete -= before;

                sortedList = Exchanges.GetSortedList()
                                      .Cast<Exchange>()
                                      .Where(x => x.HasPermission)
                                      .Select(exchange => exchange.GetFacetItem());
            }
            else
            {
                // Levels below the root look up the exchange by the first identifier part. A basis
                // with more than two parts returns null.
                ContractList contracts = Exchanges[basis[0].Identifier].Contracts;

                switch (basis.Count)
                {
                    case 1:
                        {
                            ContractList.ContractListCompleteEventHandler before = delegate { triggered = true; };

                            contracts.ContractListComplete += before;
                            contracts.ContractListComplete += Contracts_ContractListComplete;

                            if (contracts.Complete)
                            {
                                contracts.ContractListComplete -= Contracts_ContractListComplete;
                                Thread.MemoryBarrier();
                                if (triggered)
                                    return new InstrumentIdentifier.Facet[0];
                            }

                            sortedList = contracts.GetSortedList()
                                                  .Cast<Contract>()
                                                  .Select(contract => contract.GetFacetItem());
                            break;
                        }
                    case 2:
                        {
                            var markets = contracts[basis[1].Identifier].Markets;

                            MarketList.MarketListCompleteEventHandler before = delegate { triggered = true; };

                            markets.MarketListComplete += before;
                            markets.MarketListComplete += Markets_MarketListComplete;

                            if (markets.Complete)
                            {
                                markets.MarketListComplete -= Markets_MarketListComplete;
                                Thread.MemoryBarrier();
                                if (triggered)
                                    return new InstrumentIdentifier.Facet[0];
                            }

                            sortedList = markets.GetSortedList()
                                                .Cast<Market>()
                                                .Select(market => market.GetFacetItem());
                            break;
                        }
                    default:
                        return null;
                }
            }

            // The query runs only here, so a list changed by a completion event during the copy
            // can throw. In that case the result is null rather than a partial array.
            try
            {
                // Could be an exception here if ExchangeListComplete is called while we're using it
                return sortedList.ToArray();
            }
            catch
            {
                // ignored
            }

            return null;
        }
        #endregion
        #endregion

        #region IAdapter Members

        /// <summary>
        /// Removes both the pending cancel-replace entry and the broker-ID mapping. After this,
        /// GetOrAddOrder treats a later broker update for this NativeOrderID as an unseen order.
        /// </summary>
        public override void ForgetOrder(BRINENOR.CALRAREN.Order order)
        {
            _cancelReplaceOrders.Remove(order);
            OrderMapWELVANIX2GK.TryRemove(order.NativeOrderID);
        }

        #endregion

        /// <summary>
        /// Converts the broker side by its integer value, with None as the fallback, and stamps the
        /// RFQ with local time. The RFQ is raised only if the market maps to an instrument that has
        /// an adapter instrument.
        /// </summary>
        private void MarketData_MarketRFQ(Market poMarket, BuySell penBuySell, int piVolume, string psID)
        {
            Side side1;
            switch ((int)penBuySell)
            {
                case (int)BuySell.Buy:
                    side1 = Side.Buy;
                    break;
                case (int)BuySell.Sell:
                    side1 = Side.Sell;
                    break;
                default:
                    side1 = Side.None;
                    break;
            }
            var rfqTime = DateTime.Now;
            IInstrumentAdapter instrumentAdapter1 = Info.GetInstrument(poMarket.GetIdentifier());
            if (instrumentAdapter1 == null) return;
            var adapterInstrument1 = (WELVANIXAdapterInstrument)instrumentAdapter1.AdapterInstrument;
            if (adapterInstrument1 == null) return;
            adapterInstrument1.Writer.RaiseRFQ(rfqTime, side1, (uint)piVolume);
        }
    }
}
