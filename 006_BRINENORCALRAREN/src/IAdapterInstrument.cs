using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
	#region IAdapterInstrument

    /// <summary>
    /// Adapter-side counterpart of an instrument, linked through
    /// IInstrumentAdapter.AdapterInstrument and this Instrument property. Order actions report
    /// success as a bool. ReplaceOrder takes a uint quantity, so a negative size cannot be passed.
    /// GetPrice(Price, int) moves by whole increments: with an increment of 0.25, 100.00 and -2
    /// gives 99.50. The numeric overload here takes a double, while IInstrument takes a
    /// PriceDecimal.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
	public interface IAdapterInstrument : System.IDisposable
	{
		/// <summary>
		/// Instrument adapter
		/// </summary>
		IAdapter Adapter { get; }

		/// <summary>
		/// Instrument writer
		/// </summary>
		IInstrumentWriter Writer { get; set; }

		/// <summary>
		/// Instrument associated with this instance
		/// </summary>
		IInstrumentAdapter Instrument { get; set; }

		/// <summary>
		/// Underlying instrument used by this instrument (for instance option Vol)
		/// </summary>
		IAdapterInstrument Underlying { get; set; }

		/// <summary>
		/// Set the subscription frequency
		/// </summary>
		/// <param name="frequency">Desired frequency</param>
		void SetSubscription(SubscriptionFrequency frequency);

		/// <summary>
		/// Initial order placement
		/// </summary>
		/// <param name="order">Order to send</param>
		/// <returns>True if successful</returns>
		bool NewOrder(Order order);
		
		/// <summary>
		/// Change an order's working quantity or price
		/// </summary>
		/// <param name="order">Order to replace</param>
		/// <param name="quantity">New order quantity</param>
		/// <param name="limitPrice">New order price</param>
		/// <returns>True if successful</returns>
		bool ReplaceOrder(Order order, uint quantity, Price limitPrice);

		/// <summary>
		/// Cancel an order
		/// </summary>
		/// <param name="order">Order to cancel</param>
		/// <returns>True if successful</returns>
		bool CancelOrder(Order order);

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
		/// Convert the input decimal value to a Price object
		/// </summary>
		/// <param name="price">Price decimal</param>
		/// <param name="roundingOption">Rounding option to use</param>
		/// <returns>Gatekeeper.Price price</returns>
		Price GetPrice(System.Double price, RoundingOption roundingOption);

		/// <summary>
		/// Return the derived price of the input price adjusted by the specified number of price increments
		/// </summary>
		/// <param name="price">Base price</param>
		/// <param name="priceIncrements">Number of positive/negative increments to adjust the base price by</param>
		/// <returns>Adjusted price</returns>
		Price GetPrice(Price price, int priceIncrements);

		/// <summary>
		/// Called when the instrument has an update for the gatekeeper
		/// </summary>
		event System.EventHandler Updated;

		/// <summary>
		/// Called to enable depthlist updates for this instrument
		/// </summary>
		void EnableDepthUpdates();

		/// <summary>
		/// Called to disable depthlist updates for this instrument
		/// </summary>
		void DisableDepthUpdates();
	}

	#endregion
}
