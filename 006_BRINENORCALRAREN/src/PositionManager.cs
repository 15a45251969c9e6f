using System;
using System.Windows.Forms;
using System.Collections.Concurrent;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Maintains outstanding order information and tracks position state for a set of instruments.
    /// This class will monitor newly added orders and new fills for a bound instrument and update position
    /// state accordingly.
    /// </summary>
    public class PositionManager
    {
        private static readonly ILog _logger = Log.ByType(typeof(Order));
        /// <summary>
        /// Holds the position state for one instrument, keyed by account, plus the quantity of each
        /// order already counted as working volume. It stays subscribed to the instrument's order
        /// events until disposed.
        /// </summary>
        private class PositionClosure : IDisposable
        {
            public class OrderData
            {
                /// <summary>
                /// The quantity that we have considered this order for.
                /// This is the amount of volume that is accounted for in the position data.
                /// </summary>
                public uint QuantityInPNL { get; set; }
            }

            private IInstrument _instrument;
            public IInstrument Instrument => _instrument;

            private readonly PositionCollection _positions = new PositionCollection();
            public PositionCollection Positions => _positions;

            /// <summary>
            /// Records, per order, how much volume has been counted as working, so that each update
            /// applies only the difference.
            /// </summary>
            private readonly ConcurrentDictionary<Order, OrderData> _orderDatas = new ConcurrentDictionary<Order, OrderData>();

            public PositionClosure(IInstrument instrument)
            {
                _instrument = instrument;
                // Subscribing before walking the existing orders means an order added concurrently
                // can reach AddOrder twice. The TryAdd in AddOrder reports that case.
                _instrument.OrderAdded += instrument_OrderAdded;
                _instrument.OrderFilled += instrument_OrderFilled;
                _instrument.Closing += instrument_Closing;
                _instrument.OrderDeleted += instrument_OrderDeleted;
                _instrument.OrderSubmitted += instrument_OrderSubmitted;
                _instrument.OrderUpdated += instrument_OrderUpdated;

                // All existing orders add to the total PNL of this outstanding position for the account.
                ReadOnlyDictionary<OrderID, Order> orders = instrument.Orders;
                foreach (Order order in orders.Values)
                {
                    AddOrder(order);
                }
            }

            /// <summary>
            /// Safe to call more than once: _instrument is nulled after the handlers are removed.
            /// </summary>
            public void Dispose()
            {
                if (_instrument == null)
                {
                    return;
                }

                _instrument.OrderAdded -= instrument_OrderAdded;
                _instrument.OrderFilled -= instrument_OrderFilled;
                _instrument.Closing -= instrument_Closing;
                _instrument.OrderDeleted -= instrument_OrderDeleted;
                _instrument.OrderSubmitted -= instrument_OrderSubmitted;
                _instrument.OrderUpdated -= instrument_OrderUpdated;
                _instrument = null;
            }

            /// <summary>
            /// Updates an order's volume in position keeping to a new, updated amount. PNL values are only sensitive to
            /// the difference between the current amount and the new amount.
            /// </summary>
            /// <param name="order">The order to update data for.</param>
            /// <param name="newQuantity">The quantity to update to account for</param>
            /// <param name="orderData">OPTIONAL data about previously considered volume amounts for this order. Pass null to make it fetch from the dictionary.</param>
            private void UpdateOrderPNL(Order order, uint newQuantity, OrderData orderData = null)
            {
                if (order == null)
                {
                    throw new ArgumentNullException(nameof(order));
                }
                // When no data is passed in, the order must already be registered. Otherwise
                // GetOrderData reports the problem and the update is skipped.
                if (orderData == null && !GetOrderData(order, out orderData))
                {
                    return;
                }
                uint origQuantity = orderData.QuantityInPNL;
                if (origQuantity == newQuantity)
                {
                    return;
                }
                // The subtraction wraps in unchecked uint arithmetic and the cast restores the
                // sign. For example, going from 10 to 4 gives 4-10 = 4294967290, which casts to
                // -6.
                int deltaQuantity = (int) (newQuantity - origQuantity);
                Account account = order.Account;
                // Working volume is only posted for valid accounts. QuantityInPNL is still updated
                // below, so later deltas stay consistent.
                if (account.IsValid)
                {
                    Position pos = _positions[account];
                    pos.IncrementWorkingQuantity(order.Side, deltaQuantity);
                }
                orderData.QuantityInPNL = newQuantity;
            }

            private void AddOrder(Order order)
            {
                _logger.DebugFormat("AddOrder called for {0}", order);
                OrderData orderData = new OrderData();
                // On a duplicate, the stored entry is kept and used, so only the difference in
                // working volume is applied.
                if (!_orderDatas.TryAdd(order, orderData))
                {
                    // One way this happens is a duplicate order callback for the same order.
                    _logger.ErrorFormat("Failed to add order {0}", order);
                    orderData = _orderDatas[order];
                }
                UpdateOrderPNL(order, order.WorkingQuantity, orderData);
            }

            #region Events

            private void instrument_OrderAdded(object sender, OrderAddedEventArgs e)
            {
                AddOrder(e.Order);
            }

            /// <summary>
            /// Returns false, after logging and showing a message box, when the order was never
            /// registered through AddOrder.
            /// </summary>
            private bool GetOrderData(Order order, out OrderData orderData)
            {
                if (_orderDatas.TryGetValue(order, out orderData))
                {
                    return true;
                }
                else
                {
                    string message = $"Couldn't locate position info for order {order}";
                    _logger.Error(message);
                    // Show this to the user. For example, if they reused the same stream they used to create
                    // the original order that can break the quantity tracking logic.
                    MessageBox.Show(message);
                    return false;
                }
            }

            private void instrument_OrderFilled(object sender, OrderFilledEventArgs e)
            {
                Order order = e.Order;
                OrderData orderData;
                if (!GetOrderData(order, out orderData))
                {
                    return;
                }
                uint prevQuantity = orderData.QuantityInPNL;
                FillData fillData = e.FillData;
                uint fillQuantity = fillData.Quantity;
                // The remaining working quantity is clamped at zero. For example, 5 counted with a
                // fill of 8 gives 0, not a wrapped uint.
                uint newQuantity = fillQuantity >= prevQuantity ? 0 : prevQuantity - fillQuantity;

                // Adjust position data for new filled quantity.
                _positions[order.Account].IncrementFilledQuantity(order.Side, (int) fillQuantity);

                // Update the working quantity.
                UpdateOrderPNL(order, newQuantity, orderData);
            }
            
            private void instrument_Closing(object sender, EventArgs e)
            {
                // Clears every account's position. The per-order data is kept, so later events
                // still produce deltas from the old counts.
                foreach (Position position in _positions.Values)
                {
                    position.Clear();
                }
            }
            
            private void instrument_OrderDeleted(object sender, OrderEventArgs e)
            {
                // Setting the count to 0 removes the order's whole counted working volume.
                UpdateOrderPNL(e.Order, 0);
            }

            private void instrument_OrderSubmitted(object sender, OrderEventArgs e)
            {
                Order order = e.Order;
                UpdateOrderPNL(order, order.WorkingQuantity);
            }

            private void instrument_OrderUpdated(object sender, OrderUpdatedEventArgs e)
            {
                Order order = e.Order;
                UpdateOrderPNL(order, order.WorkingQuantity);
            }

            #endregion Events
        }

        private ConcurrentDictionary<IInstrument, PositionClosure> _instrumentPositions;

        public PositionManager()
        {
            _instrumentPositions = new ConcurrentDictionary<IInstrument, PositionClosure>();
        }

        /// <summary>
        /// Binds events and monitors an instrument for its new position states.
        /// </summary>
        /// <param name="instrument">The instrument to track.</param>
        /// <returns>An object tracking the set of outstanding positions for all accounts.</returns>
        public PositionCollection Attach(IInstrument instrument)
        {
            // Attaching the same instrument again returns the existing closure. Under a race, the
            // factory may build an extra closure that subscribes to events and is never disposed.
            PositionClosure closure = _instrumentPositions.GetOrAdd(instrument, instrument1 => new PositionClosure(instrument1));
            return closure.Positions;
        }

        /// <summary>
        /// Stops updates on position data out of events that were firing until now.
        /// </summary>
        /// <param name="instrument">The previously attached instrument to stop tracking.</param>
        /// <returns>
        /// The collection of positions (may not be empty since positions bound to outstanding orders may have been bound).
        /// null if this instrument was not attached via Attach().
        /// </returns>
        public PositionCollection Detach(IInstrument instrument)
        {
            PositionClosure closure;
            // TryRemove leaves closure null when the instrument was not attached, which the
            // null-conditional calls below rely on.
            _instrumentPositions.TryRemove(instrument, out closure);
            // Disposing stops further updates, while the returned positions keep their last
            // values.
            closure?.Dispose();
            return closure?.Positions;
        }

        /// <summary>
        /// Access the collection of accounts and associated positions, per instrument.
        /// </summary>
        /// <param name="instrument">the instrument to obtain data on.</param>
        /// <returns>The collection object, or null if this instrument is not attached.</returns>
        public PositionCollection this[IInstrument instrument] {
            get
            {
                PositionClosure closure;
                _instrumentPositions.TryGetValue(instrument, out closure);
                return closure?.Positions;
            }
        }
    }
}
