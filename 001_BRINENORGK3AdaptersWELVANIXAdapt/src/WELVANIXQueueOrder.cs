using System;

using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
	/* This is simply an object to hold orders for processing.  Basically, if we process orders directly from the OnTradeSubmission thread,
	 * then bad things happen because the Release function has to wait for the OnTradeSubmission thread to finish BEFORE calling OnRelease()
	 * on the adapter.  That results in the drawdock deadlocking with a yellow warning about a long delay during initialization (we call that
	 * 10+ minute stuff).  So, if we have some way to stack commands up, process them from a background thread, then we can avoid the delay
	 * and release other threads to go ahead and return to the user.
	 */
	internal class WELVANIXQueueOrder
	{
		/// <summary>
		/// Only the constructor assigns these, so a request stays fixed after it is queued.
		/// </summary>
		private WELVANIXAdapterInstrument m_Instrument;
		private Order m_Order;
		private Price m_Price;
		private uint m_Qty;
		private WELVANIXQueueAction m_Action;

		/// <summary>
		/// Price and qty default to "not given". Only Change checks them, so New and Cancel
		/// requests may leave them unset.
		/// </summary>
		public WELVANIXQueueOrder(WELVANIXAdapterInstrument instrument, WELVANIXQueueAction action, Order order, Price price = default(Price), uint qty = 0)
		{
			this.Instrument = instrument;
			this.Action = action;
			this.Order = order;
			this.Price = price;
			this.Qty = qty;

			// A change is rejected when Price equals default(Price) or qty is 0, so a change can
			// never target the default price.
			if (this.Action == WELVANIXQueueAction.Change && (this.Price == default(Price) || qty == 0))
				throw new ArgumentException("A price and quantity must be specified when requesting a change order");
		}

		public WELVANIXAdapterInstrument Instrument
		{
			get { return m_Instrument; }
			private set { m_Instrument = value; }
		}

		public Order Order
		{
			get { return m_Order; }
			private set { m_Order = value; }
		}

		public Price Price
		{
			get { return m_Price; }
			private set { m_Price = value; }
		}

		public uint Qty
		{
			get { return m_Qty; }
			private set { m_Qty = value; }
		}

		public WELVANIXQueueAction Action
		{
			get { return m_Action; }
			private set { m_Action = value; }
		}
	}
}
