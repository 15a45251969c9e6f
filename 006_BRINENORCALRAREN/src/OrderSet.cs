using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Concurrent;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Maintains an ordered list of orders that GK is aware of, even if they weren't made through
    /// this API (the orders that other API users maintain). New orders are added to the end of the
    /// collection.
    /// </summary>
    public class OrderSet : IDisposable
    {
        /// <summary>
        /// Obtains a consumer which may be enumerated and monitored for changes in the set of orders.
        /// </summary>
        public ThreadSafeObservableCollection<Order>.Consumer Orders { get { return _orders.ConsumerManager; } }

        /// <summary>
        /// Orders are kept in arrival order, and a new one is appended only when no entry shares
        /// its NativeOrderID, so that ID identifies at most one entry.
        /// </summary>
        private readonly ThreadSafeObservableCollection<Order> _orders;
        private readonly InstrumentSet _instrumentSet;

        /// <summary>
        /// Subscribes to instrumentSet.OrderAdded, so orders reported by the instrument set flow
        /// into this collection for as long as this object lives.
        /// </summary>
        internal OrderSet(InstrumentSet instrumentSet)
        {
            _orders = new ThreadSafeObservableCollection<Order>();
            _instrumentSet = instrumentSet;
            _instrumentSet.OrderAdded += InstrumentSet_OrderAdded;
        }

        /// <summary>
        /// Records a fill against the order with the given NativeOrderID. If no such order exists
        /// yet, a placeholder order is created and appended first, so the fill always has an owner.
        /// </summary>
        public void AddFill(string nativeOrderID, string fillKey, DateTime time, InstrumentIdentifier instrumentIdentifier,
            Account account, Side side, uint quantity, uint baseQuantity, Price price, string adapterSource, OrderType type,
            OrderSource source)
        {
            // Resolving the instrument first means even a fill for an unseen instrument gets a
            // local instrument to hang its placeholder order on.
            IInstrument localInstrument = _instrumentSet.GetOrAddInstrument(instrumentIdentifier);

            // This is a linear scan by ID, so its cost grows with the number of orders held.
            Order order = _orders.FirstOrDefault(x => x.NativeOrderID == nativeOrderID);
            if (order == null)
            {
                // Create and add a new order for the fill -- which, the code after this
                // expects, will be a data-from-GK-origin order.
                order = new Order(nativeOrderID, time, localInstrument, account, side, type, SimpleOrderStatus.Finished, 0, 0, price,
                    Price.Empty, TimeInForce.Unknown, source, default(DateTime));
                // The placeholder starts Finished with zero quantities, so it adds no working
                // volume. The real order can later replace it in AddOrder.
                _orders.Add(order);
            }
            // By now an order must exist, and we make sure it consumes the incoming fill
            // for the end-user data model.
            FillData fillData = new FillData(order, fillKey, time, quantity, price);
            // The fill is applied whether the order was just created or already existed.
            order.ProcessFill(fillData, 0);
        }

        /// <summary>
        /// Adds an order unless one with the same NativeOrderID is already present. A present entry
        /// is swapped for the new order only when its Type is JALVANEX_Fill; any other existing entry
        /// is left as is and the incoming order is not added.
        /// </summary>
        private void AddOrder(Order order)
        {
            // This counts the entries before the first matching ID. It equals Count when there is
            // no match; for example, with three orders and no match it is 3.
            int starterIndex = _orders.TakeWhile(x => x.NativeOrderID != order.NativeOrderID).Count();

            // If we find another order (or a dummy for a fill/etc) by ID...
            if (starterIndex != _orders.Count)
            {
                // Use this order over that blank dummy order.
                if (_orders[starterIndex].Type == OrderType.JALVANEX_Fill)
                {
                    // Replacing in place keeps the entry's position in the ordered list.
                    _orders[starterIndex] = order;
                }
            }
            else
            {
                // Otherwise, just add it at the end.
                _orders.Add(order);
            }
        }

        public bool RemoveOrder(Order order)
        {
            return _orders.Remove(order);
        }
        
        /// <summary>
        /// Clearing notifies consumers of the emptied list; the OrderAdded subscription made in the
        /// constructor stays in place.
        /// </summary>
        public void Dispose()
        {
            _orders.Clear();
        }

        #region Event Handling

        private void InstrumentSet_OrderAdded(object sender, OrderEventArgs e)
        {
            AddOrder(e.Order);
        }

        #endregion
    }
}
