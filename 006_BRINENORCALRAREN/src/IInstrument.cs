using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows.Threading;
using BRINENOR.CALRAREN.Enumeration;
using static JALVANEX.UserSession;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.CALRAREN
{
	#region IInstrument

	/// <summary>
	/// Public interface for IInstrument
	/// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
	public interface IInstrument : INotifyPropertyChanged, System.IDisposable, BRINENOR.CALRAREN.Leasing.IReferenceTenant
	{
		/// <summary>
		/// AccountProvider
		/// </summary>
		IAccountProvider AccountProvider { get; }

		/// <summary>
		/// Instrument identifier
		/// </summary>
		InstrumentIdentifier Identifier { get; }

		/// <summary>
		/// Instrument source
		/// </summary>
		string Source { get; }

		/// <summary>
		/// Discovery state
		/// </summary>
		DiscoveryState DiscoveryState { get; }

		/// <summary>
		/// Get the instrument expiry date
		/// </summary>
		System.DateTime Expiry { get; }

		/// <summary>
		/// Calculate years until instrument expiry
		/// </summary>
		double YearsToExpiry { get; }

		/// <summary>
		/// Returns a list of instruments that are part of this instruments tree
		/// </summary>
		IList<IInstrument> InstrumentDependencies { get; }

		/// <summary>
		/// Instrument type
		/// </summary>
		InstrumentType Type { get; }

		/// <summary>
		/// Instrument status
		/// </summary>
		InstrumentStatus Status { get; }

		/// <summary>
		/// Instrument attributes
		/// </summary>
		InstrAttr Attributes { get; }

		/// <summary>
		/// Instrument callput
		/// </summary>
		CallPut CallPut { get; }

		/// <summary>
		/// Instrument strike
		/// </summary>
		double? Strike { get; }

		/// <summary>
		/// Best implied bid price
		/// </summary>
		Price ImpliedBid { get; }

		/// <summary>
		/// Best direct bid
		/// </summary>
		Price DirectBid { get; }

		/// <summary>
		/// Best bid price
		/// </summary>
		Price MergedBid { get; }

		/// <summary>
		/// Implied bid quantity
		/// </summary>
		uint ImpliedBidQuantity { get; }

		/// <summary>
		/// Direct bid quantity
		/// </summary>
		uint DirectBidQuantity { get; }

		/// <summary>
		/// Merged bid quantity
		/// </summary>
		uint MergedBidQuantity { get; }

		/// <summary>
		/// Implied ask price
		/// </summary>
		Price ImpliedAsk { get; }

		/// <summary>
		/// Best direct ask
		/// </summary>
		Price DirectAsk { get; }

		/// <summary>
		/// Best ask price
		/// </summary>
		Price MergedAsk { get; }

		/// <summary>
		/// Implied ask quantity
		/// </summary>
		uint ImpliedAskQuantity { get; }

		/// <summary>
		/// Direct ask quantity
		/// </summary>
		uint DirectAskQuantity { get; }

		/// <summary>
		/// Merged ask quantity
		/// </summary>
		uint MergedAskQuantity { get; }

		/// <summary>
		/// Last price
		/// </summary>
		Price Last { get; }

		/// <summary>
		/// Last trade quantity
		/// </summary>
		uint LastQuantity { get; }

		/// <summary>
		/// Settle price
		/// </summary>
		Price Settle { get; }

		/// <summary>
		/// Change from previous settle price
		/// </summary>
		Price Change { get; }

		/// <summary>
		/// High trading price for the instrument
		/// </summary>
		Price High { get; }

		/// <summary>
		/// Low trading price for the instrument
		/// </summary>
		Price Low { get; }

		/// <summary>
		/// Open trading price for the instrument
		/// </summary>
		Price Open { get; }

		/// <summary>
		/// High limit price for the instrument
		/// </summary>
		Price HighLimit { get; }

		/// <summary>
		/// Low limit price for the instrument
		/// </summary>
		Price LowLimit { get; }

		/// <summary>
		/// Depth of market lists
		/// </summary>
		DepthLists Depth { get; }

		/// <summary>
		/// Trading volume for the instrument
		/// </summary>
		uint Volume { get; }

		/// <summary>
		/// Default price increment size
		/// </summary>
		System.Double PriceIncrement { get; }

		/// <summary>
		/// Initialisation
		/// </summary>
		/// <param name="instrument">Instrument message object</param>
		void LoadValues(JALVANEX.UserSession.Instrument instrument);

		/// <summary>
		/// Order types supported by this instrument
		/// </summary>
		ReadOnlySet<OrderType> SupportedOrderTypes { get; }

		/// <summary>
		/// Times in force supported by this instrument
		/// </summary>
		ReadOnlySet<TimeInForce> SupportedTimesInForce { get; }

		/// <summary>
		/// Read only dictionary of orders from OrderID
		/// </summary>
		ReadOnlyDictionary<OrderID, Order> Orders { get; }

		/// <summary>
		/// Explain yourself in a few words
		/// </summary>
		string ShortDescription { get; }

		/// <summary>
		/// Essay desciribing yourself
		/// </summary>
		string LongDescription { get; }

		/// <summary>
		/// SubscriptionFrequency frequency
		/// </summary>
		SubscriptionFrequency SubscriptionFrequency { get; }

		/// <summary>
		/// Total desired quantity message field is supported on the order?
		/// </summary>
		bool IsTotalDesiredQuantitySupported { get; }

		/// <summary>
		/// Add an external server order to gatekeeper
		/// </summary>
		/// <param name="order">Order on server</param>
		/// <param name="isExternal">if true, this order is a foreign order</param>
		/// <returns>True if successful</returns>
		bool AddOrder(Order order, bool isExternal);

		/// <summary>
		/// Manually fill an order
		/// </summary>
		/// <param name="price">Order price</param>
		/// <param name="qty">Quantity filled</param>
		/// <param name="side">Trade side</param>
		/// <param name="account">Account of trader</param>
		/// <returns>Order object associated with this cross or null if not found</returns>
		Order AddManualFill(Price price, uint qty, Side side, Account account);

		/// <summary>
		/// New order for this instrument
		/// </summary>
		/// <param name="order">Order to send</param>
		/// <returns>True if successful</returns>
		bool NewOrder(Order order);

		/// <summary>
		/// Change an order's working quantity or price
		/// </summary>
		/// <param name="order">Order to replace</param>
		/// <param name="quantity">New order quantity</param>
		/// <param name="price">New order price</param>
		/// <returns>True if successful</returns>
		bool ReplaceOrder(Order order, uint quantity, Price price);

		/// <summary>
		/// Cancel an order
		/// </summary>
		/// <param name="order">Order to cancel</param>
		/// <returns>True if successful</returns>
		bool CancelOrder(Order order);

		/// <summary>
		/// Get an order
		/// </summary>
		/// <param name="orderID">ID order number</param>
		Order GetOrder(OrderID orderID);

		/// <summary>
		/// Parse the input string 123 or 123.25 or 123\25 or 123-25 and return a Price
		/// </summary>
		/// <param name="price">Price string</param>
		/// <returns>Price price</returns>
		Price GetPrice(string price);

		/// <summary>
		/// Parse the input string 123 or 123.25 or 123\25 or 123-25 and return a Price
		/// </summary>
		/// <param name="price">Price string</param>
		/// <param name="roundingOption">Rounding option to use</param>
		/// <returns>Price price</returns>
		Price GetPrice(string price, RoundingOption roundingOption);

		/// <summary>
		/// Convert the input tick based value to a Price object
		/// </summary>
		/// <param name="price">Price decimal</param>
		/// <param name="roundingOption">Rounding option to use</param>
		/// <returns>Gatekeeper.Price price</returns>
		Price GetPrice(PriceDecimal price, RoundingOption roundingOption);

		/// <summary>
		/// Return the derived price of the input price adjusted by the specified number of price increments
		/// </summary>
		/// <param name="price">Base price</param>
		/// <param name="priceIncrements">Number of positive/negative increments to adjust the base price by</param>
		/// <returns>Adjusted price</returns>
		Price GetPrice(Price price, int priceIncrements);

        /// <summary>
        /// Begin detaching the instrument, returning a list of unfreeable references.
        /// </summary>
        /// <param name="unfreeableList">Unfreeable references</param>
        /// <returns>True if the instrument can be immediately detached</returns>
        bool BeginDetach(out System.Collections.ObjectModel.ReadOnlyCollection<ILeaseRoot> unfreeableList);

		/// <summary>
		/// Unsubscribe from the order update events
		/// </summary>
		/// <param name="order">Order</param>
		void UnhookOrderEvents(Order order);

		/// <summary>
		/// Instrument multiplier
		/// </summary>
		double InstrumentMultiplier { get; set; }

		/// <summary>
		/// Notification
		/// </summary>
		event System.EventHandler DiscoveryStateChanged;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.InstrumentDepthUpdatedEventHandler DepthUpdated;

		/// <summary>
		/// Notification
		/// </summary>
		event System.EventHandler Updated;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderEventHandler OrderStatusUpdated;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderFilledEventHandler OrderFilled;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderActionRejectedEventHandler OrderActionRejected;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderRejectedEventHandler OrderRejected;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderEventHandler OrderDeleted;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderEventHandler OrderSubmitted;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderUpdatedEventHandler OrderUpdated;

		/// <summary>
		/// Notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.OrderAddedEventHandler OrderAdded;

		/// <summary>
		/// Event is triggered when the instrument stops running
		/// </summary>
		event System.EventHandler Closing;

		/// <summary>
		/// Event to check if the instrument has any subscribers (otherwise free up resources)
		/// </summary>
		event BRINENOR.CALRAREN.Event.InstrumentSubscriptionEventHandler CheckSubscription;

		/// <summary>
		/// Event is triggered when the instrument is detached from the adapter
		/// </summary>
		event System.EventHandler Detaching;

        /// <summary>
        /// Gets the current pricing adapter
        /// </summary>
        IPriceModel PriceModel { get; set; }

		/// <summary>
		/// Event occurs when the pricing adapter is set "selected" or changed "PriceModel"
		/// </summary>
		event System.EventHandler PriceModelChanged;

		/// <summary>
		/// Event occurs when the instrument receievs a request for quote
		/// </summary>
		event BRINENOR.CALRAREN.Event.RequestForQuoteEventHandler RequestForQuote;
        
		/// <summary>
		/// Quantity of rfqs for instrument
		/// </summary>
		uint RFQCount { get; }

		/// <summary>
		/// Gets the timestamp of the last known rfq
		/// </summary>
		System.DateTime LastRFQ { get; }

		/// <summary>
		/// Gets a collection of legs that are associated with a single instrument
		/// </summary>
		System.Collections.Generic.IList<Leg> Legs { get; }
	}

	#endregion

	#region IInstrumentAdapter

    public interface IInstrumentAdapter : IInstrument, INotifyPropertyChanged, System.IDisposable, BRINENOR.CALRAREN.Leasing.IReferenceTenant
	{
		/// <summary>
		/// AdapterInfo
		/// </summary>
		AdapterInfo AdapterInfo { get; set; }

		/// <summary>
		/// IAdapterInstrument interface
		/// </summary>
		IAdapterInstrument AdapterInstrument { get; set; }
	}

	#endregion
}
