using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.Text.RegularExpressions;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Leasing;
using BRINENOR.SpreadBandit.@internal;

namespace BRINENOR.SpreadBandit
{
	/// <summary>
	/// A synthetic instrument priced from its legs: each leg counts with its price multiplier, and
	/// one spread lot is OrderMultiplier lots of each leg (a negative multiplier sells the leg when
	/// the spread is bought). Orders on the spread quote on the active-quoting legs; a fill of a
	/// quote is hedged on the other legs (SpreadInstrument.Engine.cs). It is saved with the
	/// workspace and started again when read back.
	/// </summary>
	[DataContract]
	public sealed unsafe partial class SpreadInstrument : IInstrument, ILeaseRoot, IAccountProvider
	{
		[DataMember]
		private InstrumentIdentifier _identifier;
		[DataMember]
		private List<Leg> _legs;
		[DataMember]
		private uint _nativeDecimals;
		[DataMember]
		private PriceDisplayMode _priceDisplayMode;
		[DataMember]
		private Account[] _accounts;

		private static readonly ILog s_log = Log.ByType( typeof( SpreadInstrument ) );
		private SpreadBanditCore _core;
		private object _mutex;
		private LeaseStore _leaseStore;
		private ConcurrentDictionary<OrderID, Order> _orders;
		private OrderDictionary _orderDictionary;
		private SpreadHandle _spread;
		private SpreadEventsHandle _events;
		private InstrumentPointer[] _legInstruments;
		private CachedPrice _bid, _ask, _last, _settle;
		private uint _bidQuantity, _askQuantity;
		private DepthLists _depth;
		private IPriceModel _priceModel;
		private double _instrumentMultiplier;
		private bool _disposed;

		public SpreadInstrument(SpreadBanditCore core, InstrumentIdentifier identifier, List<Leg> legs, uint nativeDecimals,
		                        PriceDisplayMode priceDisplayMode, IEnumerable<Account> accounts)
		{
			_core = core;
			_identifier = identifier;
			_legs = legs;
			_nativeDecimals = nativeDecimals;
			_priceDisplayMode = priceDisplayMode;
			_accounts = accounts.ToArray();
			Start();
		}

		[OnDeserialized]
		private void OnDeserialized(StreamingContext context)
		{
			Start();
		}

		/// <summary>
		/// Builds the native half (the spread, its event sink and one MInstrument a leg), takes the
		/// legs' market events and prices the spread.
		/// </summary>
		private void Start()
		{
			_mutex = new object();
			_leaseStore = new LeaseStore( this );
			_orders = new ConcurrentDictionary<OrderID, Order>();
			_spreadOrders = new Dictionary<Order, SpreadOrder>();
			_legOrders = new Dictionary<Order, LegOrder>();
			_outbox = new List<Action>();
			_priceModel = new IdentityPriceModel();
			_instrumentMultiplier = 1;
			_depth = new DepthLists();
			_bid.Native = new NativePriceHandle();
			_ask.Native = new NativePriceHandle();
			_last.Native = new NativePriceHandle();
			_settle.Native = new NativePriceHandle();

			var events = global::Module1.@new<Native.SpreadInstrumentNativeEvents>();
			events->Host = global::Module1.Root( this );
			_events = new SpreadEventsHandle( events );
			var spread = global::Module1.@new<Native.Spread>();
			((Native.IInstrument*)spread)->Events = events;
			_spread = new SpreadHandle( spread );
			_orderDictionary = new OrderDictionary( (Native.IInstrument*)spread );

			_legInstruments = new InstrumentPointer[_legs.Count];
			for( int i = 0; i < _legs.Count; i++ ) {
				_legs[i].Owner = this;
				var leg = global::Module1.@new<MInstrument>();
				leg->Spread = spread;
				leg->Leg = i;
				leg->Broker.Instrument = global::Module1.Root( _legs[i].Instrument );
				var forwarder = new MInstrumentGC( leg );
				leg->Forwarder = global::Module1.Root( forwarder );
				_legInstruments[i] = new InstrumentPointer( leg );
				forwarder.subscribeTo( InstrumentEventSubscription.DepthUpdated );
				forwarder.subscribeTo( InstrumentEventSubscription.Updated );
				forwarder.subscribeTo( InstrumentEventSubscription.DiscoveryStateChanged );
			}
			if( _core != null )
				_core.Add( this );
			Recalculate();
		}

		#region The spread's own members

		public IList<Leg> Legs
		{
			get { return _legs.AsReadOnly(); }
		}

		public uint NativeDecimals
		{
			get { return _nativeDecimals; }
		}

		public PriceDisplayMode PriceDisplayMode
		{
			get { return _priceDisplayMode; }
		}

		public IList<Account> Accounts
		{
			get { return Array.AsReadOnly( _accounts ); }
		}

		private ILog SpreadLog
		{
			get { return _core != null ? _core.SpreadBanditLog : s_log; }
		}

		/// <summary>
		/// The spread's tick: the greatest common divisor of the legs' ticks, each times its price
		/// multiplier (legs 0.25 x 1 and 0.01 x 2 give 0.01). 0 until every leg knows its tick.
		/// </summary>
		public double PriceIncrement
		{
			get
			{
				decimal gcd = 0;
				foreach( var leg in _legs ) {
					double tick = leg.Instrument.PriceIncrement * Math.Abs( leg.PriceMultiplier );
					if( !(tick > 0) || double.IsInfinity( tick ) )
						return 0;
					for( decimal a = gcd, b = (decimal)tick; ; ) {
						if( b == 0 ) {
							gcd = a;
							break;
						}
						var t = a % b;
						a = b;
						b = t;
					}
				}
				return (double)gcd;
			}
		}

		#endregion

		#region Prices

		/// <summary>
		/// Writes a price under the display mode: Decimal with NativeDecimals places; Fractional
		/// as whole and ticks of the spread's tick ("4 + 3", "0 - 3"), Full with the tick's
		/// denominator ("4 + 3 / 400", "-3 / 400").
		/// </summary>
		internal string FormatPrice(double value)
		{
			var increment = PriceIncrement;
			if( _priceDisplayMode == PriceDisplayMode.Decimal || !(increment > 0) )
				return value.ToString( "F" + _nativeDecimals, CultureInfo.InvariantCulture );
			var negative = value < 0;
			var ticks = (long)Math.Round( Math.Abs( value ) / increment );
			var denominator = (long)Math.Round( 1 / increment );
			if( denominator < 1 )
				denominator = 1;
			var whole = ticks / denominator;
			var numerator = ticks % denominator;
			var wholeText = (negative && whole != 0 ? "-" : "") + whole;
			if( numerator == 0 )
				return wholeText;
			if( _priceDisplayMode == PriceDisplayMode.FractionalNumeratorOnly )
				return wholeText + (negative ? " - " : " + ") + numerator;
			var fraction = numerator + " / " + denominator;
			if( whole == 0 )
				return (negative ? "-" : "") + fraction;
			return wholeText + (negative ? " - " : " + ") + fraction;
		}

		private static readonly Regex s_fractional = new Regex( @"^\s*(-?)(\d+)\s*([+-])\s*(\d+)\s*(?:/\s*(\d+))?\s*$|^\s*(-?)(\d+)\s*/\s*(\d+)\s*$" );

		/// <summary>
		/// Reads what FormatPrice writes, and plain decimals.
		/// </summary>
		private double ParsePrice(string text)
		{
			double value;
			if( double.TryParse( text, NumberStyles.Float, CultureInfo.InvariantCulture, out value ) )
				return value;
			var match = s_fractional.Match( text );
			if( !match.Success )
				return double.NaN;
			var increment = PriceIncrement;
			var g = match.Groups;
			if( g[8].Success )
				return (g[6].Value == "-" ? -1 : 1) * double.Parse( g[7].Value ) / double.Parse( g[8].Value );
			var whole = double.Parse( g[2].Value );
			var fraction = double.Parse( g[4].Value ) * (g[5].Success ? 1 / double.Parse( g[5].Value ) : increment);
			return (g[1].Value == "-" ? -whole : whole) + (g[3].Value == "-" ? -fraction : fraction);
		}

		/// <summary>
		/// A price of the spread, rounded to its tick as asked.
		/// </summary>
		private Price MakePrice(double value, RoundingOption roundingOption = RoundingOption.Nearest)
		{
			var increment = PriceIncrement;
			if( double.IsNaN( value ) || double.IsInfinity( value ) )
				return Price.Empty;
			if( increment > 0 ) {
				var ticks = value / increment;
				switch( roundingOption ) {
				case RoundingOption.Up:
					ticks = Math.Ceiling( ticks - 1e-9 );
					break;
				case RoundingOption.Down:
					ticks = Math.Floor( ticks + 1e-9 );
					break;
				default:
					ticks = Math.Round( ticks );
					break;
				}
				value = Math.Round( ticks * increment, 12 );
			}
			return Price.Create( this, FormatPrice( value ), value );
		}

		public Price GetPrice(string price)
		{
			return GetPrice( price, RoundingOption.Nearest );
		}

		public Price GetPrice(string price, RoundingOption roundingOption)
		{
			return MakePrice( ParsePrice( price ), roundingOption );
		}

		public Price GetPrice(PriceDecimal price, RoundingOption roundingOption)
		{
			if( price.Type == PriceDecimalType.Custom )
				price = _priceModel.Convert( price, PriceDecimalType.Default );
			return MakePrice( price.Value, roundingOption );
		}

		public Price GetPrice(Price price, int priceIncrements)
		{
			if( !price.IsValid )
				return Price.Empty;
			return MakePrice( price.Decimal.Value + priceIncrements * PriceIncrement );
		}

		public Price MergedBid { get { return _bid.Managed; } }
		public Price DirectBid { get { return _bid.Managed; } }
		public Price ImpliedBid { get { return Price.Empty; } }
		public uint MergedBidQuantity { get { return _bidQuantity; } }
		public uint DirectBidQuantity { get { return _bidQuantity; } }
		public uint ImpliedBidQuantity { get { return 0; } }
		public Price MergedAsk { get { return _ask.Managed; } }
		public Price DirectAsk { get { return _ask.Managed; } }
		public Price ImpliedAsk { get { return Price.Empty; } }
		public uint MergedAskQuantity { get { return _askQuantity; } }
		public uint DirectAskQuantity { get { return _askQuantity; } }
		public uint ImpliedAskQuantity { get { return 0; } }
		public Price Last { get { return _last.Managed; } }
		public uint LastQuantity { get { return 0; } }
		public Price Settle { get { return _settle.Managed; } }

		public Price Change
		{
			get { return _last.Native.HasValue && _settle.Native.HasValue ? MakePrice( _last.Native.Ref->Value - _settle.Native.Ref->Value ) : Price.Empty; }
		}

		public Price High { get { return Price.Empty; } }
		public Price Low { get { return Price.Empty; } }
		public Price Open { get { return Price.Empty; } }
		public Price HighLimit { get { return Price.Empty; } }
		public Price LowLimit { get { return Price.Empty; } }
		public DepthLists Depth { get { return _depth; } }
		public uint Volume { get { return 0; } }

		public IPriceModel PriceModel
		{
			get { return _priceModel; }
			set
			{
				_priceModel = value;
				Raise( PriceModelChanged );
			}
		}

		public double InstrumentMultiplier
		{
			get { return _instrumentMultiplier; }
			set
			{
				_instrumentMultiplier = value;
				OnPropertyChanged( InstrumentProperties.InstrumentMultiplier );
			}
		}

		#endregion

		#region Description

		public InstrumentIdentifier Identifier { get { return _identifier; } }
		public string Source { get { return _identifier.Source; } }
		public string ShortDescription { get { return _identifier[0].Text; } }
		public string LongDescription { get { return ShortDescription + " (" + string.Join( ", ", _legs.Select( leg => leg.PriceMultiplier + " x " + leg.Instrument.ShortDescription ) ) + ")"; } }
		string ILeaseRoot.RootName { get { return "Spread " + ShortDescription; } }
		public IAccountProvider AccountProvider { get { return this; } }
		public InstrumentType Type { get { return InstrumentType.GKSpread; } }
		public InstrAttr Attributes { get { return InstrAttr.None; } }
		public CallPut CallPut { get { return CallPut.None; } }
		public double? Strike { get { return null; } }
		public DateTime Expiry { get { return _legs.Min( leg => leg.Instrument.Expiry ); } }
		public double YearsToExpiry { get { return _legs.Min( leg => leg.Instrument.YearsToExpiry ); } }
		public IList<IInstrument> InstrumentDependencies { get { return _legs.Select( leg => leg.Instrument ).ToList().AsReadOnly(); } }
		public SubscriptionFrequency SubscriptionFrequency { get { return SubscriptionFrequency.Normal; } }
		public bool IsTotalDesiredQuantitySupported { get { return false; } }
		public ReadOnlySet<OrderType> SupportedOrderTypes { get { return new ReadOnlySet<OrderType>( new HashSet<OrderType> { OrderType.Limit } ); } }
		public ReadOnlySet<TimeInForce> SupportedTimesInForce { get { return new ReadOnlySet<TimeInForce>( new HashSet<TimeInForce> { TimeInForce.GTC } ); } }
		public uint RFQCount { get { return 0; } }
		public DateTime LastRFQ { get { return default( DateTime ); } }

		IList<CALRAREN.Leg> IInstrument.Legs
		{
			get { return _legs.Select( leg => new CALRAREN.Leg( leg.Instrument.Identifier, leg.PriceMultiplier, leg.OrderMultiplier ) ).ToList().AsReadOnly(); }
		}

		/// <summary>
		/// Available once every leg is; Offline if any leg is.
		/// </summary>
		public DiscoveryState DiscoveryState
		{
			get { return _legs.Min( leg => leg.Instrument.DiscoveryState ); }
		}

		/// <summary>
		/// Open while every leg is open; else the status of the first leg that is not.
		/// </summary>
		public InstrumentStatus Status
		{
			get { return _legs.Select( leg => leg.Instrument.Status ).Where( status => status != InstrumentStatus.Open ).DefaultIfEmpty( InstrumentStatus.Open ).First(); }
		}

		/// <summary>
		/// A spread is made from its legs, not from the account service's instrument data.
		/// </summary>
		public void LoadValues(JALVANEX.UserSession.Instrument instrument)
		{
		}

		#endregion

		#region Accounts

		public Account DefaultAccount
		{
			get { return _accounts[0]; }
			set { throw new NotSupportedException(); }
		}

		public bool IsDefaultAccountReadOnly { get { return true; } }

		#endregion

		#region Leasing and lifetime

		public LeaseStore LeaseStore { get { return _leaseStore; } }

		/// <summary>
		/// Frees every lease on the spread and detaches it, unless a holder refuses.
		/// </summary>
		public bool BeginDetach(out ReadOnlyCollection<ILeaseRoot> unfreeableList)
		{
			using( var freer = _leaseStore.BuildFreer() ) {
				unfreeableList = freer.Unfreeable;
				if( !freer.IsFreeable )
					return false;
				freer.Free();
			}
			Dispose();
			return true;
		}

		/// <summary>
		/// Tells the listeners that the spread is detaching and closing, pulls its quotes, and
		/// releases its native half and its legs. A second call does nothing.
		/// </summary>
		public void Dispose()
		{
			lock( _mutex ) {
				if( _disposed )
					return;
				_disposed = true;
				foreach( var spreadOrder in _spreadOrders.Values.ToList() )
					CancelQuotes( spreadOrder );
			}
			Flush();
			Raise( Detaching );
			Raise( Closing );
			lock( _mutex ) {
				foreach( var leg in _legInstruments ) {
					global::Module1.DestroyInstrument( leg.Ptr );
					global::Module1.delete( leg.Ptr );
				}
				_events.Dispose();
				_spread.Dispose();
				_bid.Native.Dispose();
				_ask.Native.Dispose();
				_last.Native.Dispose();
				_settle.Native.Dispose();
			}
			foreach( var leg in _legs )
				leg.Dispose();
			if( _core != null )
				_core.Remove( this );
		}

		#endregion

		#region Orders

		public ReadOnlyDictionary<OrderID, Order> Orders
		{
			get { return new ReadOnlyDictionary<OrderID, Order>( _orderDictionary ); }
		}

		internal ConcurrentDictionary<OrderID, Order> OrderMap
		{
			get { return _orders; }
		}

		public Order GetOrder(OrderID orderID)
		{
			Order order;
			_orders.TryGetValue( orderID, out order );
			return order;
		}

		/// <summary>
		/// Orders of the spread are only its own; outside orders and manual fills have no legs to
		/// go to.
		/// </summary>
		public bool AddOrder(Order order, bool isExternal)
		{
			return false;
		}

		public Order AddManualFill(Price price, uint qty, Side side, Account account)
		{
			return null;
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

		private void Order_StatusUpdated(object sender, OrderEventArgs e) { OrderStatusUpdated?.Invoke( this, e ); }
		private void Order_Filled(object sender, OrderFilledEventArgs e) { OrderFilled?.Invoke( this, e ); }
		private void Order_ActionRejected(object sender, OrderActionRejectedEventArgs e) { OrderActionRejected?.Invoke( this, e ); }
		private void Order_Rejected(object sender, OrderRejectedEventArgs e) { OrderRejected?.Invoke( this, e ); }
		private void Order_Deleted(object sender, OrderEventArgs e) { OrderDeleted?.Invoke( this, e ); }
		private void Order_Submitted(object sender, OrderEventArgs e) { OrderSubmitted?.Invoke( this, e ); }
		private void Order_Updated(object sender, OrderUpdatedEventArgs e) { OrderUpdated?.Invoke( this, e ); }

		#endregion

		#region Events

		public event PropertyChangedEventHandler PropertyChanged;
		public event EventHandler DiscoveryStateChanged;
		public event InstrumentDepthUpdatedEventHandler DepthUpdated;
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
		public event EventHandler AccountsChanged;

		private void Raise(EventHandler handler)
		{
			if( handler != null )
				handler( this, EventArgs.Empty );
		}

		private void OnPropertyChanged(string propertyName)
		{
			var handler = PropertyChanged;
			if( handler != null )
				handler( this, new PropertyChangedEventArgs( propertyName ) );
		}

		#endregion
	}
}
