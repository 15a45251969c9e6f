using System;

namespace BRINENOR.CALRAREN.Event
{
	/// <summary>
	/// Event args when an instrument is added, removed or updated.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void InstrumentEventHandler(Object sender, InstrumentEventArgs e);

	/// <summary>
	/// Event args when an instrument's subscription status changes.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void InstrumentSubscriptionEventHandler(Object sender, InstrumentSubscriptionEventArgs e);

	/// <summary>
	/// Event args when an order action is rejected.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void OrderActionRejectedEventHandler(Object sender, OrderActionRejectedEventArgs e);

	/// <summary>
	/// Event args when a new order has been received from the order manager.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void OrderAddedEventHandler(Object sender, OrderAddedEventArgs e);

	/// <summary>
	/// Event args when an order changes.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void OrderEventHandler(Object sender, OrderEventArgs e);

	/// <summary>
	/// Event args when an order has been filled.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void OrderFilledEventHandler(Object sender, OrderFilledEventArgs e);

	/// <summary>
	/// Event args when an order has been rejected or canceled.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void OrderRejectedEventHandler(Object sender, OrderRejectedEventArgs e);

	/// <summary>
	/// Event args when an order has been updated.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void OrderUpdatedEventHandler(Object sender, OrderUpdatedEventArgs e);

	/// <summary>
	/// Event args when a request-for-quote has been received.
	/// </summary>
	/// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
	public delegate void RequestForQuoteEventHandler(Object sender, RequestForQuoteEventArgs e);
}
