using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using BRINENOR.CALRAREN;

namespace BRINENOR.SpreadBandit
{
	internal sealed partial class OrderDictionary
	{
		/// <summary>
		/// The orders of the spread behind the native instrument; none once the spread's event sink
		/// is detached.
		/// </summary>
		private unsafe ConcurrentDictionary<OrderID, Order> Orders
		{
			get
			{
				var spread = global::Module1.Host( (Native.Spread*)NativeInstrument );
				return spread == null ? new ConcurrentDictionary<OrderID, Order>() : spread.OrderMap;
			}
		}

		public int Count
		{
			get { return Orders.Count; }
		}

		public Order GetOrder(OrderID key)
		{
			Order order;
			Orders.TryGetValue( key, out order );
			return order;
		}

		private List<OrderID> GetKeys()
		{
			return Orders.Keys.ToList();
		}

		private List<Order> GetValues()
		{
			return Orders.Values.ToList();
		}

		private List<KeyValuePair<OrderID, Order>> GetEntries()
		{
			return Orders.ToList();
		}

		public bool Contains(KeyValuePair<OrderID, Order> item)
		{
			return object.Equals( GetOrder( item.Key ), item.Value );
		}
	}
}
