using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// The one instrument that the core keeps per identifier. Its adapter writes the market data
    /// through the instrument's Writer, and order calls go on to the adapter's instrument. The
    /// instrument keeps its orders and passes their events on with itself as the sender. A
    /// workspace stores it by identifier, with its kind, expiry, strike and price model.
    /// </summary>
    [DataContract]
    [SuppressUnmanagedCodeSecurity]
    public partial class Instrument : IInstrumentAdapter
    {
        [DataMember(Name = "Identifier")]
        private InstrumentIdentifier _identifier;
        [DataMember(Name = "Expiry")]
        private DateTime _expiry;
        [DataMember(Name = "Type")]
        private InstrumentType _type;
        [DataMember(Name = "CallPut")]
        private CallPut _callPut;
        [DataMember(Name = "Strike")]
        private double? _strike;
        [DataMember(Name = "PriceModel")]
        private IPriceModel _priceModel;
        [DataMember(Name = "InstrumentMultiplier")]
        private double _instrumentMultiplier;

        private DiscoveryState _discoveryState;
        private InstrumentStatus _status;
        private InstrAttr _attributes;
        private Price _bid, _ask, _last, _settle, _change, _high, _low, _open, _highLimit, _lowLimit;
        private uint _bidQuantity, _askQuantity, _lastQuantity, _volume;
        private DepthLists _depth;
        private double _priceIncrement;
        private IList<Leg> _legs;
        private ReadOnlySet<OrderType> _supportedOrderTypes;
        private ReadOnlySet<TimeInForce> _supportedTimesInForce;
        private bool _isTotalDesiredQuantitySupported;
        private SubscriptionFrequency _subscriptionFrequency;
        private uint _rfqCount;
        private DateTime _lastRFQ;

        private ConcurrentDictionary<OrderID, Order> _orders;
        private LeaseStore _leaseStore;
        private InstrumentWriter _writer;
        private AdapterInfo _adapterInfo;
        private IAdapterInstrument _adapterInstrument;
        private InstrumentDepthUpdatedEventHandler _depthUpdated;
        private object _mutex;
        private bool _isDisposed;

        public Instrument(InstrumentIdentifier identifier)
        {
            Initialize();
            _identifier = identifier;
        }

        /// <summary>
        /// Deserialization runs no constructor, so the parts that are not stored are made here.
        /// </summary>
        [OnDeserializing]
        private void Initialize(StreamingContext context = default(StreamingContext))
        {
            _mutex = new object();
            _orders = new ConcurrentDictionary<OrderID, Order>();
            _leaseStore = new LeaseStore(this);
            _writer = new InstrumentWriter(this);
            _priceModel = default(IdentityPriceModel);
            _instrumentMultiplier = 1.0;
            _legs = new List<Leg>();
            InitializeGreeks();
        }

        #region Identity and description

        public InstrumentIdentifier Identifier { get { return _identifier; } }
        public string Source { get { return _identifier.Source; } }
        public LeaseStore LeaseStore { get { return _leaseStore; } }

        /// <summary>
        /// The adapter's information, from the adapter instrument, or else looked up by Source.
        /// </summary>
        public AdapterInfo AdapterInfo
        {
            get
            {
                var adapterInfo = _adapterInfo;
                var manager = Core.AdapterManager;
                if (adapterInfo == null && manager != null)
                    manager.Adapters.TryGetValue(Source, out adapterInfo);
                return adapterInfo;
            }
            set { _adapterInfo = value; }
        }

        public IAccountProvider AccountProvider { get { return AdapterInfo; } }

        public string ShortDescription
        {
            get { return Describe(x => x.ShortInstrumentDescriptionFormat); }
        }

        public string LongDescription
        {
            get { return Describe(x => x.LongInstrumentDescriptionFormat); }
        }

        /// <summary>
        /// The adapter's format filled with the facets' texts; the identifier itself when there is
        /// no adapter or the format asks for more facets than there are.
        /// </summary>
        private string Describe(Func<AdapterInfo, string> format)
        {
            var adapterInfo = AdapterInfo;
            if (adapterInfo != null && format(adapterInfo) != null)
            {
                try
                {
                    return _identifier.GetDescription(format(adapterInfo));
                }
                catch (FormatException)
                {
                }
            }
            return _identifier.ToString();
        }

        public override string ToString()
        {
            return ShortDescription;
        }

        #endregion

        #region Values written by the adapter

        public DiscoveryState DiscoveryState { get { return _discoveryState; } }
        public DateTime Expiry { get { return _expiry; } }
        public double YearsToExpiry { get { return MathUtil.CalculateYearsToDate(_expiry); } }
        public InstrumentType Type { get { return _type; } }
        public InstrumentStatus Status { get { return _status; } }
        public InstrAttr Attributes { get { return _attributes; } }
        public CallPut CallPut { get { return _callPut; } }
        public double? Strike { get { return _strike; } }

        public Price DirectBid { get { return _bid; } }
        public Price MergedBid { get { return _bid; } }
        public uint DirectBidQuantity { get { return _bidQuantity; } }
        public uint MergedBidQuantity { get { return _bidQuantity; } }
        public Price DirectAsk { get { return _ask; } }
        public Price MergedAsk { get { return _ask; } }
        public uint DirectAskQuantity { get { return _askQuantity; } }
        public uint MergedAskQuantity { get { return _askQuantity; } }

        /// <summary>
        /// The best implied levels, read from the depth lists; empty without depth.
        /// </summary>
        public Price ImpliedBid { get { return BestLevel(x => x.ImpliedBid).Key; } }
        public uint ImpliedBidQuantity { get { return BestLevel(x => x.ImpliedBid).Value; } }
        public Price ImpliedAsk { get { return BestLevel(x => x.ImpliedAsk).Key; } }
        public uint ImpliedAskQuantity { get { return BestLevel(x => x.ImpliedAsk).Value; } }

        private KeyValuePair<Price, uint> BestLevel(Func<DepthLists, SortedDictionary<Price, uint>> side)
        {
            var depth = _depth;
            return depth == null ? default(KeyValuePair<Price, uint>) : side(depth).FirstOrDefault();
        }

        public Price Last { get { return _last; } }
        public uint LastQuantity { get { return _lastQuantity; } }
        public Price Settle { get { return _settle; } }
        public Price Change { get { return _change; } }
        public Price High { get { return _high; } }
        public Price Low { get { return _low; } }
        public Price Open { get { return _open; } }
        public Price HighLimit { get { return _highLimit; } }
        public Price LowLimit { get { return _lowLimit; } }
        public DepthLists Depth { get { return _depth; } }
        public uint Volume { get { return _volume; } }
        public double PriceIncrement { get { return _priceIncrement; } }
        public IList<Leg> Legs { get { return _legs; } }
        public ReadOnlySet<OrderType> SupportedOrderTypes { get { return _supportedOrderTypes; } }
        public ReadOnlySet<TimeInForce> SupportedTimesInForce { get { return _supportedTimesInForce; } }
        public bool IsTotalDesiredQuantitySupported { get { return _isTotalDesiredQuantitySupported; } }
        public SubscriptionFrequency SubscriptionFrequency { get { return _subscriptionFrequency; } }
        public uint RFQCount { get { return _rfqCount; } }
        public DateTime LastRFQ { get { return _lastRFQ; } }

        /// <summary>
        /// This instrument, and its underlying when it has one.
        /// </summary>
        public IList<IInstrument> InstrumentDependencies
        {
            get
            {
                var dependencies = new List<IInstrument> { this };
                var underlying = Underlying;
                if (underlying != null)
                    dependencies.Add(underlying);
                return dependencies;
            }
        }

        /// <summary>
        /// Takes the values that the account service keeps for this instrument.
        /// </summary>
        public void LoadValues(JALVANEX.UserSession.Instrument instrument)
        {
            InstrumentType type;
            if (Enum.TryParse(instrument.type, true, out type))
                _writer.Type = type;
            if (_type == InstrumentType.Option)
            {
                _writer.Strike = (double)instrument.strike;
                _writer.CallPut = instrument.isCall ? CallPut.Call : CallPut.Put;
            }
            DateTime expiry;
            if (DateTime.TryParse(instrument.expiry, CultureInfo.InvariantCulture, DateTimeStyles.None, out expiry))
                _writer.Expiry = expiry;
            if (instrument.contractMultiplier != 0)
                InstrumentMultiplier = (double)instrument.contractMultiplier;
        }

        #endregion

        #region Settings kept with the workspace

        public IPriceModel PriceModel
        {
            get { return _priceModel; }
            set
            {
                if (Equals(_priceModel, value))
                    return;
                _priceModel = value ?? default(IdentityPriceModel);
                PriceModelChanged?.Invoke(this, EventArgs.Empty);
                OnPropertyChanged(nameof(PriceModel));
            }
        }

        public double InstrumentMultiplier
        {
            get { return _instrumentMultiplier; }
            set
            {
                if (_instrumentMultiplier == value)
                    return;
                _instrumentMultiplier = value;
                OnPropertyChanged(InstrumentProperties.InstrumentMultiplier);
            }
        }

        #endregion

        #region Adapter

        public IInstrumentWriter Writer { get { return _writer; } }

        /// <summary>
        /// Linking an adapter instrument hands it this instrument's writer and links it back.
        /// </summary>
        public IAdapterInstrument AdapterInstrument
        {
            get { return _adapterInstrument; }
            set
            {
                var old = _adapterInstrument;
                if (old == value)
                    return;
                if (old != null)
                    old.Updated -= AdapterInstrument_Updated;
                _adapterInstrument = value;
                if (old != null && old.Instrument == this)
                    old.Instrument = null;
                if (value == null)
                    return;

                if (value.Adapter != null && value.Adapter.Info != null)
                    _adapterInfo = value.Adapter.Info;
                value.Writer = _writer;
                value.Updated += AdapterInstrument_Updated;
                value.Instrument = this;
                if (_depthUpdated != null)
                    value.EnableDepthUpdates();
            }
        }

        private void AdapterInstrument_Updated(object sender, EventArgs e)
        {
            Updated?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Asks who wants this instrument's data and how often, and tells the adapter. Everyone
        /// gets at least normal updates; a CheckSubscription handler may ask for more.
        /// </summary>
        private void UpdateSubscription()
        {
            var e = new InstrumentSubscriptionEventArgs(this);
            e.Adjust(SubscriptionFrequency.Normal);
            CheckSubscription?.Invoke(this, e);
            _subscriptionFrequency = e.SubscriptionFrequency;
            var adapterInstrument = _adapterInstrument;
            if (adapterInstrument != null)
                adapterInstrument.SetSubscription(_subscriptionFrequency);
        }

        #endregion

        #region Prices

        public Price GetPrice(string price)
        {
            var adapterInstrument = _adapterInstrument;
            return adapterInstrument == null ? Price.Empty : adapterInstrument.GetPrice(price);
        }

        public Price GetPrice(string price, RoundingOption roundingOption)
        {
            var adapterInstrument = _adapterInstrument;
            if (adapterInstrument == null)
                return Price.Empty;
            if (roundingOption == RoundingOption.Exact)
                return adapterInstrument.GetPrice(price);
            return adapterInstrument.GetPrice(price, roundingOption);
        }

        /// <summary>
        /// The value is taken to the adapter's own (default) form through the price model first.
        /// Exact gives the price only when the value lies on an increment, and Empty otherwise.
        /// </summary>
        public Price GetPrice(PriceDecimal price, RoundingOption roundingOption)
        {
            var adapterInstrument = _adapterInstrument;
            if (adapterInstrument == null || price.IsEmpty || !price.HasFiniteValue)
                return Price.Empty;
            double value = PriceModel.Convert(price, PriceDecimalType.Default);
            if (roundingOption != RoundingOption.Exact)
                return adapterInstrument.GetPrice(value, roundingOption);

            var nearest = adapterInstrument.GetPrice(value, RoundingOption.Nearest);
            double difference = System.Math.Abs((double)nearest.Decimal - value);
            return nearest.IsValid && difference <= 1e-9 * System.Math.Max(1.0, System.Math.Abs(value)) ? nearest : Price.Empty;
        }

        public Price GetPrice(Price price, int priceIncrements)
        {
            var adapterInstrument = _adapterInstrument;
            return adapterInstrument == null ? Price.Empty : adapterInstrument.GetPrice(price, priceIncrements);
        }

        #endregion

        #region Orders

        public ReadOnlyDictionary<OrderID, Order> Orders
        {
            get { return new ReadOnlyDictionary<OrderID, Order>(_orders); }
        }

        public Order GetOrder(OrderID orderID)
        {
            Order order;
            return _orders.TryGetValue(orderID, out order) ? order : null;
        }

        /// <summary>
        /// Takes in an order that the adapter reported (external) or that was made here. An order
        /// whose OrderID is already held is not taken again.
        /// </summary>
        public bool AddOrder(Order order, bool isExternal)
        {
            if (!_orders.TryAdd(order.OrderID, order))
                return false;
            HookOrderEvents(order);
            OrderAdded?.Invoke(this, new OrderAddedEventArgs(order, isExternal));
            return true;
        }

        /// <summary>
        /// Sends the order through the adapter and keeps it once the adapter has taken it.
        /// </summary>
        public bool NewOrder(Order order)
        {
            var adapterInstrument = _adapterInstrument;
            if (adapterInstrument == null || !adapterInstrument.NewOrder(order))
                return false;
            AddOrder(order, false);
            return true;
        }

        public bool ReplaceOrder(Order order, uint quantity, Price price)
        {
            var adapterInstrument = _adapterInstrument;
            return adapterInstrument != null && adapterInstrument.ReplaceOrder(order, quantity, price);
        }

        public bool CancelOrder(Order order)
        {
            var adapterInstrument = _adapterInstrument;
            return adapterInstrument != null && adapterInstrument.CancelOrder(order);
        }

        /// <summary>
        /// Books a fill that was made outside any adapter, as a filled order of its own.
        /// </summary>
        public Order AddManualFill(Price price, uint qty, Side side, Account account)
        {
            var order = new Order(this, account, side, OrderType.ManualFill, qty, OrderSource.Manual, null, price);
            order.SetNativeID(order.OrderID.Value);
            AddOrder(order, false);
            order.ProcessFill(new FillData(order, order.OrderID.Value, DateTime.Now, qty, price), 0);
            return order;
        }

        private void HookOrderEvents(Order order)
        {
            order.StatusUpdated += Order_StatusUpdated;
            order.Filled += Order_Filled;
            order.ActionRejected += Order_ActionRejected;
            order.Rejected += Order_Rejected;
            order.Deleted += Order_Deleted;
            order.Submitted += Order_Submitted;
            order.Updated += Order_Updated;
        }

        public void UnhookOrderEvents(Order order)
        {
            order.StatusUpdated -= Order_StatusUpdated;
            order.Filled -= Order_Filled;
            order.ActionRejected -= Order_ActionRejected;
            order.Rejected -= Order_Rejected;
            order.Deleted -= Order_Deleted;
            order.Submitted -= Order_Submitted;
            order.Updated -= Order_Updated;
        }

        private void Order_StatusUpdated(object sender, OrderEventArgs e) { OrderStatusUpdated?.Invoke(this, e); }
        private void Order_Filled(object sender, OrderFilledEventArgs e) { OrderFilled?.Invoke(this, e); }
        private void Order_ActionRejected(object sender, OrderActionRejectedEventArgs e) { OrderActionRejected?.Invoke(this, e); }
        private void Order_Rejected(object sender, OrderRejectedEventArgs e) { OrderRejected?.Invoke(this, e); }
        private void Order_Deleted(object sender, OrderEventArgs e) { OrderDeleted?.Invoke(this, e); }
        private void Order_Submitted(object sender, OrderEventArgs e) { OrderSubmitted?.Invoke(this, e); }
        private void Order_Updated(object sender, OrderUpdatedEventArgs e) { OrderUpdated?.Invoke(this, e); }

        #endregion

        #region Detaching

        /// <summary>
        /// Frees every lease on the instrument and closes it, unless a lessee names a lease root
        /// that holds on to it; those roots are handed back.
        /// </summary>
        public bool BeginDetach(out ReadOnlyCollection<ILeaseRoot> unfreeableList)
        {
            using (var freer = _leaseStore.BuildFreer())
            {
                unfreeableList = freer.Unfreeable;
                if (!freer.IsFreeable)
                    return false;
                freer.Free();
            }
            Dispose();
            return true;
        }

        /// <summary>
        /// Tells the listeners that the instrument is detaching and closing, and lets go of the
        /// adapter instrument and of the underlying. A second call does nothing.
        /// </summary>
        public void Dispose()
        {
            if (_isDisposed)
                return;
            _isDisposed = true;
            Detaching?.Invoke(this, EventArgs.Empty);
            Closing?.Invoke(this, EventArgs.Empty);
            var adapterInstrument = _adapterInstrument;
            if (adapterInstrument != null)
                adapterInstrument.Dispose();
            DisposeGreeks();
        }

        #endregion

        #region Events

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler DiscoveryStateChanged;
        public event EventHandler Updated;
        public event OrderEventHandler OrderStatusUpdated;
        public event OrderFilledEventHandler OrderFilled;
        public event OrderActionRejectedEventHandler OrderActionRejected;
        public event OrderRejectedEventHandler OrderRejected;
        public event OrderEventHandler OrderDeleted;
        public event OrderEventHandler OrderSubmitted;
        public event OrderUpdatedEventHandler OrderUpdated;
        public event OrderAddedEventHandler OrderAdded;
        public event EventHandler Closing;
        public event InstrumentSubscriptionEventHandler CheckSubscription;
        public event EventHandler Detaching;
        public event EventHandler PriceModelChanged;
        public event RequestForQuoteEventHandler RequestForQuote;

        /// <summary>
        /// The adapter sends full depth only while someone listens.
        /// </summary>
        public event InstrumentDepthUpdatedEventHandler DepthUpdated
        {
            add
            {
                bool first;
                lock (_mutex)
                {
                    first = _depthUpdated == null;
                    _depthUpdated += value;
                }
                if (first)
                    _adapterInstrument?.EnableDepthUpdates();
            }
            remove
            {
                bool last;
                lock (_mutex)
                {
                    last = _depthUpdated != null;
                    _depthUpdated -= value;
                    last &= _depthUpdated == null;
                }
                if (last)
                    _adapterInstrument?.DisableDepthUpdates();
            }
        }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
