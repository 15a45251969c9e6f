/*
 * Connects the XTAPI gateway to the program's adapter model, turning gateway callbacks into
 * instrument updates and Order objects. One process-wide gateway object supplies availability and
 * the customer list, while each adapter instance owns its own instrument notifiers and order set.
 * Instrument callbacks find or create an XTAPIAdapterInstrument keyed by the instrument
 * identifier. Order callbacks go through GetOrAddOrder, which builds or refreshes an Order in a
 * key-to-order map that all instances share. A fill arrives as two separate events, fill data and
 * order filled; they are paired per site order key through two queues, except inside a fill block,
 * and are then applied by ProcessCompleteOrderFilledData.
 */
namespace BRINENOR.GK3.Adapters.XTAPI_Adapter
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Collections.Concurrent;
    using System.Security;
    using System.Windows.Forms;
    using BRINENOR.CALRAREN;
    using BRINENOR.CALRAREN.Enumeration;
    using BRINENOR.CALRAREN.Event;
    using global::XTAPI;

    /// <summary>
    /// The attribute makes the runtime skip its unmanaged-code permission stack walk for unmanaged
    /// calls made from this class.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal sealed class XTAPI : AdapterBase<XTAPIAdapterInstrument>
    {
        public const string AdapterName = "XTAPI";

        /// <summary>
        /// Log entries from this class carry the type name as their prefix.
        /// </summary>
        static readonly ILog _logger = new PrefixedLog(Log.ByType(typeof(XTAPI)), typeof(XTAPI).Name);

        /// <summary>
        /// Written only by the static gateway handler, from the gateway's available and unavailable
        /// notices.
        /// </summary>
        static private bool Available = false;

        /// <summary>
        /// Holds the latest customer list the gateway reported, so an instance built after that
        /// notice can still fill its Accounts in the constructor; it stays empty until the first
        /// customer-list notice.
        /// </summary>
        static private List<Account> statAccountList = new List<Account>();
        /// <summary>
        /// Stays default(Account) until a customer list arrives. After that it is kept only while
        /// the list still contains it, and otherwise becomes the list's first entry.
        /// </summary>
        static private Account statDefaultAccount = default(Account);

        /// <summary>
        /// The form that accepts instruments by drag and drop.
        /// </summary>
        public XTAPIDropForm DropForm { get; private set; }
        /// <summary>
        /// The primary XTAPI instance.
        /// </summary>
        public static TTGate Gate { get; private set; }
        /// <summary>
        /// The notifier of Order events.
        /// </summary>
        public TTInstrNotify InstrumentNotifyOrders { get; private set; }
        /// <summary>
        /// The notifier of depth update events.
        /// </summary>
        public TTInstrNotify InstrumentNotifyDepth { get; private set; }
        /// <summary>
        /// The notifier of 'top of the book price' update events.
        /// </summary>
        public TTInstrNotify InstrumentNotifyTopOfBook { get; private set; }
        /// <summary>
        /// The set of known Orders.
        /// </summary>
        public TTOrderSet OrderSet { get; private set; }
        /// <summary>
        /// Contains weak references to all currently known XTAPI adapter instruments.
        /// Used to avoid void shared member function calls and buggy behaviour over XTAPI when disposing of an instrument.
        /// </summary>
        public readonly WeakReferenceTable<XTAPIAdapterInstrument> WeakReferenceTable = new WeakReferenceTable<XTAPIAdapterInstrument>();
        /// <summary>
        /// Contains failed attempts to get a Future (XTAPIAdapterInstrument).
        /// </summary>
        public readonly Dictionary<InstrumentIdentifier, BRINENOR.WeakReference<XTAPIAdapterInstrument>> AttemptedFutures = new Dictionary<InstrumentIdentifier, BRINENOR.WeakReference<XTAPIAdapterInstrument>>();
        /// <summary>
        /// Contains successful attempts to get a Future (XTAPIAdapterInstrument).
        /// </summary>
        public readonly Dictionary<InstrumentIdentifier, BRINENOR.WeakReference<XTAPIAdapterInstrument>> FuturesSubscribed = new Dictionary<InstrumentIdentifier, BRINENOR.WeakReference<XTAPIAdapterInstrument>>();
        /// <summary>
        /// Contains Options (XTAPIAdapterInstrument) still waiting for their underlying Future.
        /// The InstrumentIdentifier represents a Future and maps it to a list of Options to pass a reply if the underlying Future was not found.
        /// </summary>
        public readonly Dictionary<InstrumentIdentifier, List<BRINENOR.WeakReference<XTAPIAdapterInstrument>>> OptionsNeedingFuture = new Dictionary<InstrumentIdentifier, List<BRINENOR.WeakReference<XTAPIAdapterInstrument>>>();

        /// <summary>
        /// Series keys whose instrument already had its alias set by this instance, so the alias is
        /// written once per key.
        /// </summary>
        private readonly HashSet<string> _aliasedInstruments = new HashSet<string>();
        /// <summary>
        /// Fill-data objects waiting for their matching order-filled event, per site order key and
        /// in arrival order.
        /// </summary>
        private readonly Dictionary<string, Queue<TTFillObj>> _fillDataProcessed = new Dictionary<string, Queue<TTFillObj>>();
        /// <summary>
        /// Order objects from order-filled events waiting for their matching fill data, per site
        /// order key and in arrival order; this is the mirror of the queue above.
        /// </summary>
        private readonly Dictionary<string, Queue<TTOrderObj>> _filledProcessed = new Dictionary<string, Queue<TTOrderObj>>();
        /// <summary>
        /// Static, so every adapter instance reads and writes the same site-order-key to Order map.
        /// GetOrAddOrder and fill processing add entries, and ForgetOrder removes them.
        /// </summary>
        public static ConcurrentDictionary<string, Order> OrderMapXTAPI2GK = new ConcurrentDictionary<string, Order>(); // hacky dirty fix - avoids having to inject (unnecessary?) code and logic.
        /// <summary>
        /// True between the fill-block start and end events; while it is set, fill data is applied
        /// at once rather than paired with an order-filled event.
        /// </summary>
        private bool _inFillBlock;

        /// <summary>
        /// Created only when the configuration enables instrument drop; otherwise it stays null.
        /// </summary>
        private TTDropHandler _ttDropHandler;

        /// <summary>
        /// Builds and wires the notifiers and the order set for this instance, optionally sets up
        /// the drop window, and copies any customer list already received. The adapter is marked
        /// connected without waiting for a gateway status notice.
        /// </summary>
        public XTAPI(AdapterInfo info, XTAPIConfig config)
            : base(info)
        {
            // One gateway serves every adapter instance of the process; the static handler keeps
            // the account list for instances launched later.
            if (Gate == null)
            {
                Gate = new TTGate();
                Gate.OnStatusUpdate += Gate_OnStatusUpdate;
            }
            // Every instance adds its own handler to the shared gateway, so Close must remove it
            // again.
            Gate.OnStatusUpdate += _ttGate_OnStatusUpdate;

            // Order notifier: its found and not-found callbacks create adapter instruments or
            // report missing ones. AttachInstrument attaches instruments to it and to the
            // top-of-book notifier.
            InstrumentNotifyOrders = new TTInstrNotify();
            InstrumentNotifyOrders.OnNotifyFound += InstrumentNotifyOrders_OnNotifyFound;
            InstrumentNotifyOrders.OnNotifyNotFound += InstrumentNotify_OnNotifyNotFound;

            // Top-of-book notifier: it uses the adapter instrument's update filter and has price
            // updates switched on; each update is forwarded to the mapped adapter instrument's
            // OnUpdate.
            InstrumentNotifyTopOfBook = new TTInstrNotify { UpdateFilter = XTAPIAdapterInstrument.UpdateFilter, EnablePriceUpdates = 1 };
            InstrumentNotifyTopOfBook.OnNotifyUpdate += InstrumentNotifyTopOfBook_OnNotifyUpdate;
            InstrumentNotifyTopOfBook.OnNotifyNotFound += InstrumentNotify_OnNotifyNotFound;

            // Depth notifier with depth updates switched on; its data callbacks are forwarded to
            // the mapped adapter instrument's OnDepthUpdate, and Close detaches all its
            // instruments.
            InstrumentNotifyDepth = new TTInstrNotify { EnableDepthUpdates = 1 };
            InstrumentNotifyDepth.OnNotifyDepthData += InstrumentNotifyDepth_OnNotifyDepthData;
            InstrumentNotifyDepth.OnNotifyNotFound += InstrumentNotify_OnNotifyNotFound;

            // The integer flags switch on fill data, order update data and order sending, with
            // normal status notification.
            OrderSet = new TTOrderSet
            {
                EnableOrderFillData = 1,
                EnableOrderUpdateData = 1,
                OrderStatusNotifyMode = enumOrderStatusNotifyMode.ORD_NOTIFY_NORMAL,
                EnableOrderSend = 1
            };
            // All ten order-set handlers are attached before Open, so any notice the set raises
            // from opening onward reaches them. Close removes the same ten handlers.
            OrderSet.OnOrderActionRejected += _ttOrderSet_OnOrderActionRejected;
            OrderSet.OnOrderDeleted += _ttOrderSet_OnOrderDeleted;
            OrderSet.OnOrderFillData += _ttOrderSet_OnOrderFillData;
            OrderSet.OnOrderFilled += _ttOrderSet_OnOrderFilled;
            OrderSet.OnOrderFillBlockEnd += _ttOrderSet_OnOrderFillBlockEnd;
            OrderSet.OnOrderFillBlockStart += _ttOrderSet_OnOrderFillBlockStart;
            OrderSet.OnOrderRejected += _ttOrderSet_OnOrderRejected;
            OrderSet.OnOrderSetUpdate += _ttOrderSet_OnOrderSetUpdate;
            OrderSet.OnOrderSubmitted += _ttOrderSet_OnOrderSubmitted;
            OrderSet.OnOrderUpdated += _ttOrderSet_OnOrderUpdated;
            OrderSet.Open(1);

            if (config.InstrumentDrop)
            {
                _ttDropHandler = new TTDropHandler();
                _ttDropHandler.OnNotifyDrop += _ttDropHandler_OnNotifyDrop;
                Action showDropForm = () =>
                {
                    // The form is created and shown before its window handle is registered with
                    // the drop handler; the handle is narrowed to int for that call.
                    DropForm = new XTAPIDropForm();
                    DropForm.Show();
                    _ttDropHandler.RegisterDropWindow((int)DropForm.Handle);
                };
                // Under Mono only the program's UI thread pumps WinForms messages, so the window is
                // made there, through the program's first form; this thread's dispatcher pumps none.
                if (Type.GetType("Mono.Runtime") != null && Application.OpenForms.Count != 0)
                    Application.OpenForms[0].BeginInvoke(showDropForm);
                else
                    showDropForm();
            }

            // A gateway that is already running has sent its customer list before.
            if (statAccountList.Count != 0)
            {
                // The current default account is replaced by the shared default only when the
                // copied list does not contain it.
                Accounts = statAccountList.ToArray();
                if (!Accounts.Contains(DefaultAccount))
                    DefaultAccount = statDefaultAccount;
            }

            // Set without waiting for an available notice from the gateway.
            Connected = true;
        }

        /// <summary>
        /// A status value that matches none of the three cases, such as two flags combined into one
        /// mask, falls through the switch and is ignored.
        /// </summary>
        static private void Gate_OnStatusUpdate(int mask, string text)
        {
            switch ((enumGateStatus)mask)
            {
                case enumGateStatus.GATE_XT_AVAILABLE:
                    Available = true;
                    return;
                case enumGateStatus.GATE_XT_UNAVAILABLE:
                    Available = false;
                    return;
                case enumGateStatus.GATE_XT_CUSTLIST:
                    // Each customer name from the gateway becomes an Account, and the result
                    // replaces the whole shared list.
                    statAccountList = ((string[])Gate.Customers).Select(x => new Account(x)).ToList();
                    // Two steps: a default account missing from the new list is cleared first, and
                    // an invalid default then becomes the first customer.
                    if (statDefaultAccount.IsValid && !statAccountList.Contains(statDefaultAccount))
                        statDefaultAccount = default(Account);
                    if (!statDefaultAccount.IsValid)
                        statDefaultAccount = statAccountList.First();
                    return;
            }
        }

        /// <summary>
        /// Attaches the instrument to the order and top-of-book notifiers first, then opens it with
        /// the notify-found hint. Its found or not-found outcome therefore arrives through those
        /// notifiers' handlers.
        /// </summary>
        public void AttachInstrument(TTInstrObj instrObj)
        {
            InstrumentNotifyOrders.AttachInstrument(instrObj);
            InstrumentNotifyTopOfBook.AttachInstrument(instrObj);
            instrObj.Open((int)enumObjOpenHint.OBJ_OPEN_HINT_NOTIFY_FOUND);
        }

        /// <summary>
        /// Does nothing when no gateway was ever created.
        /// </summary>
        public override void Close()
        {
            if (XTAPI.Gate == null)
            {
                return;
            }

            // Runs on the owning thread. While the core runs, handlers are detached but the gateway
            // is left running for a later launch. Once the core is closed, the gateway's status
            // handlers are removed and Shutdown is called in a finally block so it runs even if
            // unsubscribing throws.
            SynchroneInvokeHelper.SendOrExecute(this, delegate
            {
                // Listeners hear of the closing before any handler is removed.
                OnClosing(new EventArgs<AdapterInfo>(Info));
                if (Core.IsActive)
                {
                    // Under Mono the window is the UI thread's: it is closed there, unwaited.
                    if (DropForm != null && DropForm.InvokeRequired)
                        DropForm.Post(DropForm.Close);
                    else if (DropForm != null)
                        DropForm.Close();

                    // Depth instruments are detached before their handlers are removed.
                    InstrumentNotifyDepth.DetachAllInstruments();
                    InstrumentNotifyDepth.OnNotifyDepthData -= InstrumentNotifyDepth_OnNotifyDepthData;
                    InstrumentNotifyDepth.OnNotifyNotFound -= InstrumentNotify_OnNotifyNotFound;

                    InstrumentNotifyOrders.DetachAllInstruments();
                    InstrumentNotifyOrders.OnNotifyFound -= InstrumentNotifyOrders_OnNotifyFound;
                    InstrumentNotifyOrders.OnNotifyNotFound -= InstrumentNotify_OnNotifyNotFound;

                    // The top-of-book notifier has only its handlers removed; its instruments are
                    // not detached here.
                    InstrumentNotifyTopOfBook.OnNotifyUpdate -= InstrumentNotifyTopOfBook_OnNotifyUpdate;
                    InstrumentNotifyTopOfBook.OnNotifyNotFound -= InstrumentNotify_OnNotifyNotFound;

                    if (XTAPI.Gate.OrderSetCollection.HasUpdated) // Follow docs: before deleting, check for updated
                    {
                        OrderSet.Update(XTAPI.Gate.OrderSetCollection.FirstUpdatedOrderSet); // Follow docs: The returned order set must be 'updated'
                    }

                    // Removes the same ten handlers the constructor attached.
                    OrderSet.OnOrderActionRejected -= _ttOrderSet_OnOrderActionRejected;
                    OrderSet.OnOrderDeleted -= _ttOrderSet_OnOrderDeleted;
                    OrderSet.OnOrderFillData -= _ttOrderSet_OnOrderFillData;
                    OrderSet.OnOrderFilled -= _ttOrderSet_OnOrderFilled;
                    OrderSet.OnOrderFillBlockEnd -= _ttOrderSet_OnOrderFillBlockEnd;
                    OrderSet.OnOrderFillBlockStart -= _ttOrderSet_OnOrderFillBlockStart;
                    OrderSet.OnOrderRejected -= _ttOrderSet_OnOrderRejected;
                    OrderSet.OnOrderSetUpdate -= _ttOrderSet_OnOrderSetUpdate;
                    OrderSet.OnOrderSubmitted -= _ttOrderSet_OnOrderSubmitted;
                    OrderSet.OnOrderUpdated -= _ttOrderSet_OnOrderUpdated;
                }
                else
                {
                    try
                    {
                        // Both the instance handler and the static handler are removed before
                        // Shutdown.
                        XTAPI.Gate.OnStatusUpdate -= _ttGate_OnStatusUpdate;
                        XTAPI.Gate.OnStatusUpdate -= Gate_OnStatusUpdate;
                        // Follow docs: Avoid additional code after the Shutdown has been called
                    }
                    finally
                    {
                        XTAPI.Gate.Shutdown();
                    }
                }
                // Ends the adapter: the core stops its thread once it is closed.
                Connected = false;
            });
        }

        /// <summary>
        /// The index into this array is the number of identifier parts already chosen in the basis.
        /// </summary>
        private static readonly string[] FacetNames = { "Exchange", "Product Type", "Product", "Contract" };

        /// <summary>
        /// The gateway's instruments by the levels of their identifier (GetIdentifier): exchange,
        /// product type, product and contract, which is the instrument.
        /// </summary>
        public override InstrumentFacet GetInstrumentFacet(InstrumentIdentifier basis)
        {
            // Example: a basis with two parts gives level 2, a "Product" facet labelled "Products"
            // that is not final. Three parts give "Contract", which is final because 3 equals the
            // last index. Four or more parts give null.
            int level = basis.Count;
            return level < FacetNames.Length ? new InstrumentFacet(Info, FacetNames[level], FacetNames[level] + "s", basis, _facetProducer, level == FacetNames.Length - 1) : null;
        }

        /// <summary>
        /// One producer object serves every facet this adapter returns.
        /// </summary>
        private readonly GatewayFacetProducer _facetProducer = new GatewayFacetProducer();

        /// <summary>
        /// Lists the values available at the next identifier level below a basis, by scanning the
        /// gateway's instruments.
        /// </summary>
        private sealed class GatewayFacetProducer : InstrumentFacetProducer
        {
            public override InstrumentIdentifier.Facet[] GetAvailableItems(InstrumentFacet facet, IInstrumentFacetConsumer instrumentFacetConsumer)
            {
                var basis = facet.Basis;
                // Every call scans all gateway instruments. Example: with basis [A, B] and
                // identifiers [A, B, P1, …], [A, B, P2, …] and [A, C, …], the first two match the
                // basis and the call returns the distinct items P1 and P2.
                return ((TTInstrObj[])Gate.Instruments).Select(x => x.GetIdentifier())
                    .Where(x => Enumerable.Range(0, basis.Count).All(i => x[i] == basis[i]))
                    .Select(x => x[basis.Count]).Distinct().ToArray();
            }
        }

        /// <summary>
        /// Instance counterpart of the static status handler, run on the owning thread. A
        /// customer-list notice refreshes Accounts and the default account; an unavailable notice
        /// disconnects the adapter if it is connected. Other notices are ignored.
        /// </summary>
        public void _ttGate_OnStatusUpdate(int lHintMask, string sText)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            switch ((enumGateStatus)lHintMask)
            {
                case enumGateStatus.GATE_XT_CUSTLIST:
                    this.Accounts = ((string[])Gate.Customers).Select(x => new Account(x)).ToArray();
                    // The default account is cleared when the new list lacks it, then re-read so
                    // that an invalid one falls back to the first account.
                    Account defaultAccount = DefaultAccount;
                    if (defaultAccount.IsValid && !Accounts.Contains(DefaultAccount))
                    {
                        defaultAccount = default(Account);
                        DefaultAccount = defaultAccount;
                    }

                    defaultAccount = DefaultAccount;
                    if (!defaultAccount.IsValid)
                    {
                        DefaultAccount = Accounts.First();
                    }
                    break;
                case enumGateStatus.GATE_XT_UNAVAILABLE:
                    if (Connected)
                        Info.Disconnect();
                    break;
            }
        }

        /// <summary>
        /// Public wrapper that lets code holding this adapter raise the base class's
        /// instrument-subscribed event.
        /// </summary>
        public void RaiseInstrumentSubscribed(IInstrument instrument)
        {
            base.OnInstrumentSubscribed(new InstrumentEventArgs(instrument));
        }

        /// <summary>
        /// Base-class factory; unlike _CreateAdapterInstrument, it passes no gateway instrument
        /// object and does not register in Instruments.
        /// </summary>
        protected override XTAPIAdapterInstrument CreateAdapterInstrument(IInstrumentAdapter instrument)
        {
            return new XTAPIAdapterInstrument(this, instrument);
        }

        /// <summary>
        /// Each step reads NextOrderTracker again, so the sequence is consumed as it is walked and
        /// ends at the first null tracker.
        /// </summary>
        static private IEnumerable<TTOrderTrackerObj> EnumerateOrderSetTrackers(ITTOrderSet orderSet)
        {
            for (TTOrderTrackerObj currentTracker = orderSet.NextOrderTracker; currentTracker != null; currentTracker = orderSet.NextOrderTracker)
                yield return currentTracker;
        }

        /// <summary>
        /// A one-time snapshot of an order's quantity, working quantity, prices and status, read
        /// from the order set by site key. The constructor throws KeyNotFoundException when the key
        /// is not in the set, and GetOrAddOrder turns that into a null result.
        /// </summary>
        private struct _GetOrAddOrderData
        {
            public TTOrderObj ttOrder;
            public int xtQty;
            public int xtWrk;
            public string xtPriceStr;
            public double xtPriceDbl;
            public string xtStopStr;
            public double xtStopDbl;
            public TTOrdStatus? xtOrdStatus;
            public Price limitPrice;
            public Price stopPrice;

            public _GetOrAddOrderData(XTAPIAdapterInstrument adapterInstrument, TTOrderSet ttOrderSet, string orderKey)
            {
                ttOrder = ttOrderSet.SiteKeyLookup[orderKey];

                if (ttOrder == null)
                {
                    throw new KeyNotFoundException();
                }

                // All the fields come back from one call, and each Pop must follow the order of
                // the field list; inserting a field means inserting a Pop at the same position.
                Popper<dynamic> values = ttOrder.GetValues(
                    "Qty, Wrk, Price$, Price#, Stop$, Stop#, OrdStatus&"
                    );

                xtQty = values.Pop();
                xtWrk = values.Pop();
                xtPriceStr = values.Pop();
                xtPriceDbl = values.Pop();
                xtStopStr = values.Pop();
                xtStopDbl = values.Pop();
                // The status field can be null, so it is kept nullable; GetOrderStatus maps null
                // to Undefined.
                xtOrdStatus = (TTOrdStatus?)values.Pop();

                // A null price string, or a null or empty stop string, yields an empty price rather
                // than a parse.
                limitPrice = xtPriceStr != null ? adapterInstrument.CreatePrice(xtPriceStr, xtPriceDbl) : Price.Empty;
                stopPrice = !string.IsNullOrEmpty(xtStopStr) ? adapterInstrument.CreatePrice(xtStopStr, xtStopDbl) : Price.Empty;
            }
        }

        /// <summary>
        /// Returns the customer name of the first default profile whose account, account type,
        /// FFT2, FFT3 and give-up all equal the given values, or null when none matches.
        /// </summary>
        string FindMatchingCustomer(string acct, string acctType, string fft2, string fft3, string giveUp)
        {
            return ((object[])Gate.CustomerDefaults)
                .Cast<ITTCustomerProfile>()
                .Where(customer =>
                    customer.Acct == acct &&
                    customer.AcctType == acctType &&
                    customer.FFT2 == fft2 &&
                    customer.FFT3 == fft3 &&
                    customer.GiveUp == giveUp
                )
                .Select(customer => customer.Customer)
                .FirstOrDefault();
        }

        /// <summary>
        /// Maps a gateway order status to a simple status. XTFilled, Deleted and Expired all map to
        /// Closing, and New and Void map to Opening. A null status matches no case and gives
        /// Undefined.
        /// </summary>
        static private SimpleOrderStatus GetOrderStatus(TTOrdStatus? xtOrdStatus)
        {
            switch (xtOrdStatus)
            {
                case TTOrdStatus.New:
                case TTOrdStatus.Void:
                    return SimpleOrderStatus.Opening;
                case TTOrdStatus.OK:
                case TTOrdStatus.Accepted:
                case TTOrdStatus.Resubmitted:
                    return SimpleOrderStatus.Open;
                case TTOrdStatus.XTFilled:
                    return SimpleOrderStatus.Closing;
                case TTOrdStatus.Hold:
                    return SimpleOrderStatus.Held;
                case TTOrdStatus.Deleted:
                case TTOrdStatus.Expired:
                    return SimpleOrderStatus.Closing;
                case TTOrdStatus.Rejected:
                    return SimpleOrderStatus.Rejected;
                default:
                    return SimpleOrderStatus.Undefined;
            }
        }

        /// <summary>
        /// Drops the order's entry from the shared map. A later notice for the same key then builds
        /// a new Order in GetOrAddOrder.
        /// </summary>
        public override void ForgetOrder(Order order)
        {
            ConcurrentDictionaryHelper.TryRemove(OrderMapXTAPI2GK, order.NativeOrderID);
        }

        /// <summary>
        /// Returns null, with adapterInstrument possibly still set, when the core is inactive, when
        /// no adapter instrument or wrapped instrument exists, or when the order set lacks the key.
        /// Otherwise it adds a new Order built from gateway values, or returns the mapped one,
        /// refreshed first if it is stale.
        /// </summary>
        Order GetOrAddOrder(TTInstrObj ttInstrument, string orderKey, out XTAPIAdapterInstrument adapterInstrument)
        {
            if (!Core.IsActive)
            {
                // Log disposed instrument
                adapterInstrument = null;
                return null;
            }

            XTAPIAdapterInstrument myAdapterInstrument = GetOrAddAdapterInstrument(ttInstrument);
            adapterInstrument = myAdapterInstrument;

            if (myAdapterInstrument == null)
            {
                // Log removed instrument
                return null;
            }

            IInstrumentAdapter instrument = myAdapterInstrument.Instrument;

            if (instrument == null)
            {
                // Log disposed Adapter Instrument
                return null;
            }

            try
            {
                return OrderMapXTAPI2GK.AddOrUpdate(orderKey,
                    _ =>
                    {
                        _GetOrAddOrderData values = new _GetOrAddOrderData(myAdapterInstrument, OrderSet, orderKey);
                        // A second batch of fields, popped in exactly the order listed.
                        Popper<dynamic> rawData = values.ttOrder.GetValues(
                            "Acct, AcctType, FFT1, FFT2, FFT3, GiveUp, IsBuy, OrderType, IsStop, IsGTC, IsGTD, Expiry, Date, Time"
                            );
                        string xtAcct = rawData.Pop();
                        string xtAcctType = rawData.Pop();
                        string xtFFT1 = rawData.Pop();
                        string xtFFT2 = rawData.Pop();
                        string xtFFT3 = rawData.Pop();
                        string xtGiveUp = rawData.Pop();
                        int xtIsBuy = rawData.Pop();
                        string xtOrderType = rawData.Pop();
                        int xtIsStop = rawData.Pop();
                        int xtIsGTC = rawData.Pop();
                        int xtIsGTD = rawData.Pop();
                        DateTime? xtExpiry = rawData.Pop();
                        DateTime? xtDate = rawData.Pop();
                        DateTime? xtTime = rawData.Pop();

                        // The account is the matching customer profile's name; when no profile
                        // matches, it is "@" followed by FFT1. For example, FFT1 "X1" gives
                        // account "@X1".
                        string matchingAccount = FindMatchingCustomer(xtAcct, xtAcctType, xtFFT2, xtFFT3, xtGiveUp);

                        Account myAccount = matchingAccount != null ? new Account(matchingAccount) : new Account("@" + xtFFT1);
                        Side mySide = xtIsBuy != 0 ? Side.Buy : Side.Sell;
                        OrderType myOrderType;
                        uint myQty = (uint)values.xtQty;
                        // The working quantity is the amount the gateway reports still working,
                        // which is less than the full quantity once part of the order is filled.
                        uint myWorkQty = (uint)values.xtWrk;

                        // A null expiry becomes default(DateTime); for good-till-cancel or
                        // good-till-date orders the expiry is cleared again below.
                        DateTime myOpenExpireTime = xtExpiry ?? default(DateTime);
                        TimeInForce myTimeInForce;

                        // The stop flag turns "L" into StopLimit and "M" into Stop; any other type
                        // code gives Undefined.
                        switch (xtOrderType)
                        {
                            case "L": // Limit Order
                                myOrderType = xtIsStop == 0 ? OrderType.Limit : OrderType.StopLimit;
                                break;
                            case "M": // Market Order
                                myOrderType = xtIsStop == 0 ? OrderType.Market : OrderType.Stop;
                                break;
                            default:
                                myOrderType = OrderType.Undefined;
                                break;
                        }

                        // Good-till-cancel wins over good-till-date when both flags are set; with
                        // neither set, time in force is Undefined and the expiry is kept.
                        bool hasGTX = true;
                        if (xtIsGTC != 0)
                        {
                            myTimeInForce = TimeInForce.GoodTillCancel;
                        }
                        else if (xtIsGTD != 0)
                        {
                            myTimeInForce = TimeInForce.GoodTillDate;
                        }
                        else
                        {
                            myTimeInForce = TimeInForce.Undefined;
                            hasGTX = false;
                        }

                        if (hasGTX)
                        {
                            // Alpha: We're currently not getting the proper datetime from the API, so let's just discard
                            myOpenExpireTime = default(DateTime);
                        }

                        SimpleOrderStatus myOrderStatus = GetOrderStatus(values.xtOrdStatus);

                        // Combines the date part with the time value's time of day, and falls back
                        // to the current local time when either part is null.
                        DateTime myTimestamp = xtDate != null && xtTime != null ? xtDate.Value.Add(xtTime.Value.TimeOfDay) : DateTime.Now;

                        Order myOrder;
                        try
                        {
                            myOrder = new Order(orderKey, myTimestamp, instrument, myAccount, mySide, myOrderType, myOrderStatus, myQty, myWorkQty, values.limitPrice, values.stopPrice, myTimeInForce, OrderSource.ExternalSource, myOpenExpireTime);
                        }
                        catch (InvalidOperationException)
                        {
                            // The constructor's InvalidOperationException is rethrown as
                            // NotFiniteNumberException, which the KeyNotFoundException handler
                            // below does not catch, so it propagates out of GetOrAddOrder.
                            throw new NotFiniteNumberException();
                        }

                        instrument.AddOrder(myOrder, true);
                        return myOrder;
                    },
                    (__, gkOrder) =>
                    {
                        // Refresh an existing order if stale
                        if (gkOrder.IsStale)
                        {
                            // A stale order is refreshed from a fresh snapshot. The status is
                            // updated only when it changed, and working quantity and prices only
                            // when any of them differ; the stale flag is then cleared so later
                            // notices skip the re-read.
                            _GetOrAddOrderData values = new _GetOrAddOrderData(myAdapterInstrument, OrderSet, orderKey);
                            SimpleOrderStatus oldStatus = gkOrder.SimpleStatus;
                            SimpleOrderStatus newStatus = GetOrderStatus(values.xtOrdStatus);
                            if (oldStatus != newStatus)
                                gkOrder.UpdateStatus(DateTime.Now, newStatus);
                            if (gkOrder.WorkingQuantity != values.xtWrk || gkOrder.LimitPrice != values.limitPrice || gkOrder.StopPrice != values.stopPrice)
                                gkOrder.Update(DateTime.Now, (uint)values.xtWrk, values.limitPrice, values.stopPrice);
                            gkOrder.IsStale = false;
                        }
                        return gkOrder;
                    }
                );
            }
            catch (KeyNotFoundException)
            {
                // Reached when the snapshot constructor finds no order for the key in the order
                // set.
                _logger.ErrorFormat("Couldn't find order with ID {0} in order set", orderKey);
                return null;
            }
        }

        /// <summary>
        /// Applies one fill to its Order. A null order object means the order has not been received
        /// yet: it then gives a zero working portion, and start-of-day fills are not skipped. When
        /// no Order is mapped for the key, a placeholder Order is built from the fill's own fields.
        /// </summary>
        private void ProcessCompleteOrderFilledData(TTOrderObj xtOrderObj, TTFillObj xtFillObj)
        {
            if (!CALRAREN.Core.IsActive)
                return;

            // Must be read before the SOD check, which skips start-of-day fills only when the
            // order object is present.
            bool orderReceivePending = xtOrderObj == null;

            if (xtFillObj == null)
                throw new InvalidOperationException(); // This should not happen, but it does :|

            string xtOrderKey = null;
            Popper<dynamic> myFillData = xtFillObj.GetValues("IsSOD, SiteOrderKey, FillKey, DateExec, TimeExec, Qty, Price$, Price#");
            int xtIsSOD = (int)myFillData.Pop();
            bool xtIsSOD2 = xtIsSOD != 0;

            //No message received that is relevant to trading to report - the message is here purely to transmit some details of the current position in the order set.
            if (!orderReceivePending && xtIsSOD2)
            {
                return; //Need to ignore these.
            }

            // The key is popped only after the SOD check, so the order of Pops still matches the
            // field list.
            xtOrderKey = myFillData.Pop();

            string xtFillKey = myFillData.Pop();
            DateTime xtDateExec = myFillData.Pop();
            DateTime xtTimeExec = myFillData.Pop();
            int xtQty = myFillData.Pop();
            string xtPriceStr = myFillData.Pop();
            double xtPriceDbl = myFillData.Pop();
            TTInstrObj xtInstrument = xtFillObj.Instrument;

            // The fill's instrument is found or created here, since the fill may belong to an
            // instrument not seen before.
            XTAPIAdapterInstrument xtApiAdapterInstrument = GetOrAddAdapterInstrument(xtInstrument);
            IInstrumentAdapter instrumentAdapter = xtApiAdapterInstrument.Instrument;

            var price = xtApiAdapterInstrument.CreatePrice(xtPriceStr, xtPriceDbl);

            Order order;

            // Placeholder path: base and working quantities are 0, there is no stop price, and
            // time in force is Unknown. Unlike GetOrAddOrder, the stop flag plays no part in the
            // order type here.
            if (!OrderMapXTAPI2GK.TryGetValue(xtOrderKey, out order))
            {
                // Order does not exist.
                myFillData = xtFillObj.GetValues("FFT1, IsBuy, OrderType, Date, Time, Partial");
                string xtFFT1 = myFillData.Pop();
                int xtIsBuy = myFillData.Pop();
                string xtOrderType = myFillData.Pop();
                DateTime? xtDate = myFillData.Pop();
                DateTime? xtTime = myFillData.Pop();
                string xtPartial = myFillData.Pop();

                Account myAccount = new Account("@" + xtFFT1);
                Side mySide = xtIsBuy != 0 ? Side.Buy : Side.Sell;
                OrderType myOrderType;
                uint myQty = 0;
                uint myWorkQty = 0;

                DateTime myOpenExpireTime;
                TimeInForce myTimeInForce;

                DateTime myTimestamp = xtDate != null && xtTime != null ? xtDate.Value.Add(xtTime.Value.TimeOfDay) : DateTime.Now;

                switch (xtOrderType)
                {
                    case "L": // Limit Order
                        myOrderType = OrderType.Limit;
                        break;
                    case "M": // Market Order
                        myOrderType = OrderType.Market;
                        break;
                    default:
                        myOrderType = OrderType.Unknown;
                        break;
                }

                // A partial marker "P" keeps the placeholder Open; any other value, including
                // null, makes it Closing.
                SimpleOrderStatus myOrderStatus = xtPartial != "P" ? SimpleOrderStatus.Closing : SimpleOrderStatus.Open;

                myTimeInForce = TimeInForce.Unknown;

                // For now, we'll make the assumption all received orders came from external sources.
                myOpenExpireTime = default(DateTime);

                try
                {
                    order = new Order(xtOrderKey, myTimestamp, instrumentAdapter, myAccount, mySide, myOrderType, myOrderStatus, myQty, myWorkQty, price, Price.Empty, myTimeInForce, OrderSource.ExternalSource, myOpenExpireTime);
                }
                catch (InvalidOperationException)
                {
                    // If the Order constructor rejects the values, the fill is dropped without an
                    // Order.
                    return;
                }

                instrumentAdapter.AddOrder(order, true);
                // The new Order is mapped by key so that later fills and notices for that key
                // reuse it.
                OrderMapXTAPI2GK.TryAdd(xtOrderKey, order);
            }

            // The portion is the order's still-working quantity, or 0 while the order is pending.
            // Example: an order of 10 with 4 still working passes 4.
            uint xtFillOrderPortion = orderReceivePending ? 0 : (uint)(int)TTExtensions.GetValue(xtOrderObj, "Wrk");
            // The execution time is the execution date's date part plus the execution time's time
            // of day.
            order.ProcessFill(new FillData(order, xtFillKey, xtDateExec.Date.Add(xtTimeExec.TimeOfDay), (uint)xtQty, price), xtFillOrderPortion);
        }

        /// <summary>
        /// Attaches every dropped instrument; Reset runs in a finally block, so the handler is
        /// cleared even if an attach throws.
        /// </summary>
        void _ttDropHandler_OnNotifyDrop()
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            _logger.Info("Drag and Drop detected");

            try
            {
                foreach (TTInstrObj instrObj in _ttDropHandler)
                {
                    AttachInstrument(instrObj);
                }
            }
            finally // ensure calling reset
            {
                _ttDropHandler.Reset();
            }
        }

        /// <summary>
        /// Depth data is forwarded only for instruments already mapped in Instruments; unmapped
        /// ones are ignored.
        /// </summary>
        void InstrumentNotifyDepth_OnNotifyDepthData(TTInstrNotify notify, TTInstrObj instr)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            InstrumentIdentifier identifier = instr.GetIdentifier();
            XTAPIAdapterInstrument adapterInstrument;
            if (Instruments.TryGetValue(identifier, out adapterInstrument))
            {
                adapterInstrument.OnDepthUpdate(notify);
            }
        }

        void InstrumentNotifyOrders_OnNotifyFound(TTInstrNotify notify, TTInstrObj instrObj)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            // Circumvent TTIntNotify and aliasing instrument attachment to themselves.
            string aliasBeforeChang = instrObj.SeriesKey;
            // A failed alias write is not recorded, so it is tried again the next time this series
            // key is found.
            if (!_aliasedInstruments.Contains(aliasBeforeChang))
            {
                try
                {
                    instrObj.Alias = aliasBeforeChang;
                    _aliasedInstruments.Add(aliasBeforeChang);
                }
                catch // this can happen when evil instruments are sent, which aren't properly updated without cached data
                {
                    // this avoids throwing an exception!
                }
            }

            bool isNew;
            // New adapter instruments are created without opening, around an instrument object
            // that is already found. An existing one is told it was found, since its instrument
            // object may have been opened earlier.
            XTAPIAdapterInstrument adapterInstrument = GetOrAddAdapterInstrument(instrObj, true, out isNew);
            if (!isNew)
                adapterInstrument.OnFound(); 
        }

        /// <summary>
        /// The doNotOpen local serves as the out target only to discard isNew; its value has
        /// already been passed by value.
        /// </summary>
        private XTAPIAdapterInstrument GetOrAddAdapterInstrument(TTInstrObj instrObj, bool doNotOpen = false)
        {
            return GetOrAddAdapterInstrument(instrObj, doNotOpen, out doNotOpen);
        }

        /// <summary>
        /// Runs the lookup on the owning thread. AddOrUpdateInstrument runs the first delegate for
        /// an unknown identifier and the second for a known one. A known instrument without an
        /// adapter instrument gets one created, yet isNew still reports false.
        /// </summary>
        private XTAPIAdapterInstrument GetOrAddAdapterInstrument(TTInstrObj instrObj, bool doNotOpen, out bool isNew)
        {
            bool myIsNew = true;
            XTAPIAdapterInstrument adapterInstrument = SynchroneInvokeHelper.SendOrExecute(this, delegate
            {
                XTAPIAdapterInstrument adapterInstrument1 = null;
                InstrumentIdentifier identifier = instrObj.GetIdentifier();
                Info.AddOrUpdateInstrument(identifier,
                    instrument1 => adapterInstrument1 = _CreateAdapterInstrument(instrument1, instrObj, doNotOpen),
                    instrument1 =>
                    {
                        myIsNew = false;
                        adapterInstrument1 = (XTAPIAdapterInstrument)instrument1.AdapterInstrument;
                        if (adapterInstrument1 == null)
                        {
                            instrument1.AdapterInstrument = (adapterInstrument1 = _CreateAdapterInstrument(instrument1, instrObj, doNotOpen));
                        }
                    }
                );
                return adapterInstrument1;
            });

            isNew = myIsNew;
            return adapterInstrument;
        }

        /// <summary>
        /// Registers the new adapter instrument in Instruments under its identifier and replaces
        /// any earlier entry.
        /// </summary>
        XTAPIAdapterInstrument _CreateAdapterInstrument(IInstrumentAdapter instrumentAdapter, TTInstrObj instrObj, bool doNotOpen = false)
        {
            XTAPIAdapterInstrument adapterInstrument = new XTAPIAdapterInstrument(this, instrumentAdapter, instrObj, doNotOpen);
            InstrumentIdentifier identifier = instrObj.GetIdentifier();
            Instruments[identifier] = adapterInstrument;
            return adapterInstrument;
        }

        /// <summary>
        /// A mapped instrument is told it was not found. An unmapped one is logged, and when its
        /// identifier was an attempted future, the waiting adapter instrument, if not yet
        /// collected, is told that its underlying future was not found.
        /// </summary>
        void InstrumentNotify_OnNotifyNotFound(TTInstrNotify notify, TTInstrObj instr)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            InstrumentIdentifier identifier = instr.GetIdentifier();
            XTAPIAdapterInstrument adapterInstrument;
            if (!Instruments.TryGetValue(identifier, out adapterInstrument))
            {
                _logger.ErrorFormat("Encountered instrument which didn't map: {0}", identifier);
                BRINENOR.WeakReference<XTAPIAdapterInstrument> future;
                if (AttemptedFutures.TryGetValue(identifier, out future))
                    future.Target?.OnUnderlyingNotFound();
            }
            else
                adapterInstrument.OnNotFound();
        }

        void InstrumentNotifyTopOfBook_OnNotifyUpdate(TTInstrNotify notify, TTInstrObj instr)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            XTAPIAdapterInstrument adapterInstrument;
            InstrumentIdentifier identifier = instr.GetIdentifier();
            if (Instruments.TryGetValue(identifier, out adapterInstrument))
            {
                adapterInstrument.OnUpdate();
            }

            // Otherwise this was an incompletely received expired instrument.
        }

        /// <summary>
        /// The status before the action is read from the old order object, and the gateway action
        /// maps one-to-one onto OrderAction; an unrecognised action gives Undefined.
        /// </summary>
        void _ttOrderSet_OnOrderActionRejected(TTOrderObj newOrderObj, TTOrderObj oldOrderObj, string siteOrderKey, enumOrderNotifyState orderState, enumOrderAction orderAction, int rejectQty, string rejectMessage)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            XTAPIAdapterInstrument adapterInstrument;
            Order order = GetOrAddOrder(newOrderObj.Instrument, siteOrderKey, out adapterInstrument);

            if (order == null)
            {
                // Missing order ignored
                return;
            }

            SimpleOrderStatus statusBeforeAction = GetOrderStatus((TTOrdStatus?)oldOrderObj.GetValue("OrdStatus&"));
            OrderAction orderActionForCaller;

            switch (orderAction)
            {
                case enumOrderAction.ORD_ACTION_ADD:
                    orderActionForCaller = OrderAction.Add;
                    break;
                case enumOrderAction.ORD_ACTION_CHANGE:
                    orderActionForCaller = OrderAction.Change;
                    break;
                case enumOrderAction.ORD_ACTION_DELETE:
                    orderActionForCaller = OrderAction.Delete;
                    break;
                case enumOrderAction.ORD_ACTION_HOLD:
                    orderActionForCaller = OrderAction.Hold;
                    break;
                case enumOrderAction.ORD_ACTION_NONE:
                    orderActionForCaller = OrderAction.None;
                    break;
                case enumOrderAction.ORD_ACTION_REPLACE:
                    orderActionForCaller = OrderAction.Replace;
                    break;
                case enumOrderAction.ORD_ACTION_SUBMIT:
                    orderActionForCaller = OrderAction.Submit;
                    break;
                default:
                    orderActionForCaller = OrderAction.Undefined;
                    break;
            }

            order.DoActionRejected(statusBeforeAction, orderActionForCaller, rejectMessage);
        }

        /// <summary>
        /// Looks up or creates the Order, then marks it deleted; the deleted quantity is not used.
        /// </summary>
        void _ttOrderSet_OnOrderDeleted(TTOrderObj newOrderObj, TTOrderObj oldOrderObj, string siteOrderKey, enumOrderNotifyState orderState, enumOrderAction orderAction, int delQty)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            XTAPIAdapterInstrument adapterInstrument;
            Order order = GetOrAddOrder(newOrderObj.Instrument, siteOrderKey, out adapterInstrument);

            if (order == null)
            {
                // Missing order ignored
                return;
            }

            order.DoDeleted();
        }

        /// <summary>
        /// Neither fill-block handler checks the thread; each only flips the flag that fill-data
        /// handling reads.
        /// </summary>
        void _ttOrderSet_OnOrderFillBlockEnd()
        {
            _inFillBlock = false;
        }

        void _ttOrderSet_OnOrderFillBlockStart()
        {
            _inFillBlock = true;
        }

        /// <summary>
        /// Outside a fill block, each fill-data event pairs with the oldest queued order-filled
        /// event for its key, or else is queued itself. Example: two order-filled events arrive
        /// first for key K, so K's queue holds 2; each later fill-data event takes one, and K is
        /// removed once the queue is empty.
        /// </summary>
        void _ttOrderSet_OnOrderFillData(TTFillObj fillObj)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            string siteOrderKey = fillObj.GetValue("SiteOrderKey");

            // Fills without an order key are ignored.
            if (string.IsNullOrEmpty(siteOrderKey))
                return;

            // Received via XTAPI.TTOrderSet.OnOrderFillData event

            Order order;
            // Inside a fill block, the order object is fetched only for a mapped Order with a
            // positive base quantity; otherwise null is passed and the fill is handled as pending.
            if (_inFillBlock)
            {
                TTOrderObj orderObj = null;
                if (OrderMapXTAPI2GK.TryGetValue(siteOrderKey, out order) && order.BaseQuantity > 0)
                {
                    orderObj = OrderSet.SiteKeyLookup[siteOrderKey];
                }

                ProcessCompleteOrderFilledData(orderObj, fillObj);
                return;
            }

            Queue<TTOrderObj> filledProcessedQueue;
            if (_filledProcessed.TryGetValue(siteOrderKey, out filledProcessedQueue))
            {
                // The order associated to this fill data has been completely received.
                if (filledProcessedQueue.Count > 0)
                {
                    TTOrderObj orderObj = filledProcessedQueue.Dequeue();
                    ProcessCompleteOrderFilledData(orderObj, fillObj);

                    if (filledProcessedQueue.Count == 0)
                        _filledProcessed.Remove(siteOrderKey);

                    return;
                }
            }

            // Wait for the order to be added
            _fillDataProcessed.GetOrAdd(siteOrderKey, _ => new Queue<TTFillObj>()).Enqueue(fillObj);
        }

        /// <summary>
        /// Mirror of the fill-data handler: it takes the oldest queued fill data for the key if
        /// there is any, and otherwise queues its new order object to wait for one.
        /// </summary>
        void _ttOrderSet_OnOrderFilled(TTOrderObj newOrderObj, TTOrderObj oldOrderObj, string siteOrderKey, enumOrderNotifyState orderState, int fillQty)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            Queue<TTFillObj> fillDataProcessedQueue;
            if (_fillDataProcessed.TryGetValue(siteOrderKey, out fillDataProcessedQueue))
            {
                // Fill data for the associated order has been received
                if (fillDataProcessedQueue.Count > 0)
                {
                    TTFillObj fillObj = fillDataProcessedQueue.Dequeue();
                    ProcessCompleteOrderFilledData(newOrderObj, fillObj);

                    if (fillDataProcessedQueue.Count == 0)
                        _fillDataProcessed.Remove(siteOrderKey);

                    return;
                }
            }

            // Wait for the fill data to be added
            _filledProcessed.GetOrAdd(siteOrderKey, _ => new Queue<TTOrderObj>()).Enqueue(newOrderObj);
        }

        /// <summary>
        /// The key and the reject message are read from the rejected order object itself, since
        /// this event carries no key argument.
        /// </summary>
        void _ttOrderSet_OnOrderRejected(TTOrderObj rejectedOrderObj)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            Popper<dynamic> values = rejectedOrderObj.GetValues("SiteOrderKey, Msg");
            string siteOrderKey = values.Pop();
            string rejectReason = values.Pop();

            XTAPIAdapterInstrument adapterInstrument;
            Order order = GetOrAddOrder(rejectedOrderObj.Instrument, siteOrderKey, out adapterInstrument);

            if (order == null)
            {
                // Missing order ignored
                return;
            }

            order.DoRejected(rejectReason);
        }

        /// <summary>
        /// Only trackers without an old order, which are orders new to the set, are passed to
        /// GetOrAddOrder, which maps them under their site key; the results are not used.
        /// </summary>
        void _ttOrderSet_OnOrderSetUpdate(TTOrderSet pOrderSet)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            IEnumerable<TTOrderObj> newOrders = EnumerateOrderSetTrackers(pOrderSet).Where(
                tracker => tracker.HasOldOrder == 0
                ).Select(
                tracker => tracker.NewOrder
                );

            foreach (TTOrderObj newOrder in newOrders)
            {
                XTAPIAdapterInstrument adapterInstrument;
                GetOrAddOrder(newOrder.Instrument, newOrder.GetValue("SiteKey"), out adapterInstrument);
            }
        }

        /// <summary>
        /// Looks up or creates the Order, then marks it submitted; the event's working quantity and
        /// type arguments are not used.
        /// </summary>
        void _ttOrderSet_OnOrderSubmitted(TTOrderObj newOrderObj, TTOrderObj oldOrderObj, string siteOrderKey, enumOrderAction orderAction, int wrkQty, string orderType, string orderTraits)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            XTAPIAdapterInstrument adapterInstrument;
            Order order = GetOrAddOrder(newOrderObj.Instrument, siteOrderKey, out adapterInstrument);

            if (order == null)
            {
                // Missing order ignored
                return;
            }

            order.DoSubmitted();
        }

        /// <summary>
        /// Compares the new working quantity and price strings with the order's current state, and
        /// raises DoUpdated only when one of them changed.
        /// </summary>
        void _ttOrderSet_OnOrderUpdated(TTOrderObj newOrderObj, TTOrderObj oldOrderObj, string siteOrderKey, enumOrderNotifyState orderState, enumOrderAction orderAction, int wrkQty, string orderType, string orderTraits)
        {
            if (InvokeRequired)
                throw new InvalidOperationException();

            XTAPIAdapterInstrument adapterInstrument;
            Order order = GetOrAddOrder(newOrderObj.Instrument, siteOrderKey, out adapterInstrument);

            if (order == null)
            {
                // Missing order ignored
                return;
            }

            Popper<dynamic> values = newOrderObj.GetValues(
                "Qty, Price$, Price#, Stop$, Stop#"
                );
            Popper<dynamic> previousValues = oldOrderObj.GetValues(
                "Qty, Price$, Price#, Stop$, Stop#"
                );

            // Pops follow the field list; the new quantity becomes the first argument of
            // DoUpdated.
            uint qty = (uint)values.Pop();
            string priceStr = values.Pop();
            double priceDbl = values.Pop();
            string stopStr = values.Pop();
            double stopDbl = values.Pop();

            // The old quantity is read past; the working quantity is compared with the order's.
            previousValues.Pop();
            string oldPriceStr = previousValues.Pop();
            double oldPriceDbl = previousValues.Pop();
            string oldStopStr = previousValues.Pop();
            double oldStopDbl = previousValues.Pop();

            // The new working quantity is compared with the order's working quantity so far, and
            // price and stop are compared by their string forms; when all three match, no update
            // is raised.
            uint newWorkingQuantity = (uint)wrkQty;
            // A null limit price string means no limit price, as for a market or stop order; a
            // null or empty stop string means no stop price.
            Price price = priceStr != null ? adapterInstrument.CreatePrice(priceStr, priceDbl) : Price.Empty;
            Price oldPrice = oldPriceStr != null ? adapterInstrument.CreatePrice(oldPriceStr, oldPriceDbl) : Price.Empty;
            Price stop = !string.IsNullOrEmpty(stopStr) ? adapterInstrument.CreatePrice(stopStr, stopDbl) : Price.Empty;
            Price oldStop = !string.IsNullOrEmpty(oldStopStr) ? adapterInstrument.CreatePrice(oldStopStr, oldStopDbl) : Price.Empty;

            // Example: working quantity still 5, limit strings both "100" and stop strings both
            // null, so the method returns without an update.
            if (newWorkingQuantity == order.WorkingQuantity && priceStr == oldPriceStr && stopStr == oldStopStr)
                return;

            // Arguments are the new quantity, the unchanged base quantity, the new and old working
            // quantities, then new and old limit prices and new and old stop prices.
            order.DoUpdated(qty,
                order.BaseQuantity, // newBaseQuantity
                newWorkingQuantity,
                order.WorkingQuantity,
                price,
                oldPrice,
                stop,
                oldStop
            );
        }
    }
}
