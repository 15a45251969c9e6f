using System;
using System.Collections.Generic;
using System.Linq;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// Orders on an instrument of the core, driven the way an adapter drives them, with the
    /// instrument's events and the position that PositionManager keeps.
    /// </summary>
    [Collection("Core")]
    public class CoreOrderTests
    {
        private static readonly Account s_account = new Account("A1");

        public CoreOrderTests()
        {
            CoreTestAdapter.StartCore();
        }

        private static List<string> RecordEvents(Instrument instrument)
        {
            var events = new List<string>();
            instrument.OrderSubmitted += (s, e) => events.Add("submitted");
            instrument.OrderFilled += (s, e) => events.Add("filled " + e.FillData.Quantity);
            instrument.OrderUpdated += (s, e) => events.Add("updated " + e.OldWorkingQuantity + ">" + e.WorkingQuantity);
            instrument.OrderDeleted += (s, e) => events.Add("deleted");
            instrument.OrderRejected += (s, e) => events.Add("rejected " + e.Message);
            instrument.OrderActionRejected += (s, e) => events.Add("action rejected " + (int)e.OrderAction);
            return events;
        }

        [Fact]
        public void OrderLifeFromNewToFilledMakesThePosition()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("ES", 0.25);
                var events = RecordEvents(instrument);
                var order = new Order(instrument, s_account, Side.Buy, OrderType.Limit, 10, OrderSource.Manual, null, instrument.GetPrice("100.25"));

                Assert.True(instrument.NewOrder(order));
                Assert.Equal(OrderStatus.PendingSubmission, order.Status);
                Assert.Same(order, instrument.Orders[order.OrderID]);
                Assert.Contains(order, Core.OrderSet.Orders.Consume(x => x.ToList()));
                var position = Core.PositionManager[instrument][s_account];
                Assert.Equal(0, position.WorkingBidQuantity);

                order.DoSubmitted();
                Assert.Equal(OrderStatus.Acknowledged, order.Status);
                Assert.Equal(10, position.WorkingBidQuantity);

                order.ProcessFill(new FillData(order, "F1", DateTime.Now, 4, order.LimitPrice), 6);
                Assert.Equal(OrderStatus.PartialFilled, order.Status);
                Assert.Equal(SimpleOrderStatus.Working, order.SimpleStatus);
                Assert.Equal(6, position.WorkingBidQuantity);
                Assert.Equal(4, position.FilledBidQuantity);

                // replace: the request is pending until the server confirms the new values
                var newPrice = instrument.GetPrice("100.50");
                Assert.True(order.Replace(8, newPrice));
                Assert.True(order.IsPending);
                order.DoUpdated(12, order.BaseQuantity, 8, order.WorkingQuantity, newPrice, order.LimitPrice, Price.Empty, order.StopPrice);
                Assert.False(order.IsPending);
                Assert.Equal(newPrice, order.LimitPrice);
                Assert.Equal(8, position.WorkingBidQuantity);

                order.ProcessFill(new FillData(order, "F2", DateTime.Now, 8, newPrice), 0);
                Assert.Equal(OrderStatus.Filled, order.Status);
                Assert.Equal(SimpleOrderStatus.Finished, order.SimpleStatus);
                Assert.Equal(12u, order.FillQuantity);
                Assert.Equal(0, position.WorkingBidQuantity);
                Assert.Equal(12, position.NetPosition);
                Assert.Equal(new[] { "submitted", "filled 4", "updated 6>8", "filled 8" }, events);
            }
        }

        [Fact]
        public void CancelledAndRejectedOrdersLeaveNoWorkingQuantity()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("NQ", 0.25);
                var events = RecordEvents(instrument);
                var cancelled = new Order(instrument, s_account, Side.Sell, OrderType.Limit, 5, OrderSource.Manual, null, instrument.GetPrice("200"));
                var rejected = new Order(instrument, s_account, Side.Sell, OrderType.Limit, 3, OrderSource.Manual, null, instrument.GetPrice("201"));
                Assert.True(instrument.NewOrder(cancelled));
                Assert.True(instrument.NewOrder(rejected));
                var position = Core.PositionManager[instrument][s_account];

                cancelled.DoSubmitted();
                Assert.Equal(5, position.WorkingAskQuantity);
                Assert.True(cancelled.Cancel());
                cancelled.DoDeleted();
                Assert.Equal(OrderStatus.Cancelled, cancelled.Status);
                Assert.False(cancelled.Status.IsWorkingOrPending());

                rejected.DoRejected("price out of range");
                Assert.Equal(OrderStatus.Rejected, rejected.Status);
                Assert.Equal(0, position.WorkingAskQuantity);
                Assert.Equal(0, position.NetPosition);
                Assert.Equal(new[] { "submitted", "deleted", "rejected price out of range" }, events);
            }
        }

        [Fact]
        public void RefusedRequestsAndRepeatedFillsChangeNothingTheyShouldNot()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("CL", 0.01);
                var events = RecordEvents(instrument);
                var order = new Order(instrument, s_account, Side.Buy, OrderType.Limit, 10, OrderSource.Manual, null, instrument.GetPrice("50"));
                Assert.True(instrument.NewOrder(order));
                order.DoSubmitted();

                Assert.True(order.Cancel());
                order.DoActionRejected(SimpleOrderStatus.Working, OrderAction.Delete, "too late");
                Assert.Equal(OrderStatus.CancelReject, order.Status);
                Assert.True(order.Status.IsWorking());
                Assert.False(order.IsPending);

                var fill = new FillData(order, "F1", DateTime.Now, 2, order.LimitPrice);
                order.ProcessFill(fill, 8);
                order.ProcessFills(new[] { fill, new FillData(order, "F1", DateTime.Now, 2, order.LimitPrice) }, 8);
                Assert.Equal(2u, order.FillQuantity);
                Assert.Equal(2, Core.PositionManager[instrument][s_account].NetPosition);

                // an order that neither buys nor sells is refused; one without a valid price is not sent
                Assert.Throws<InvalidOperationException>(() => new Order("X1", DateTime.Now, instrument, s_account, Side.None, OrderType.Limit, SimpleOrderStatus.Working, 1, 1, order.LimitPrice, Price.Empty, TimeInForce.GTC, OrderSource.External));
                Assert.False(instrument.NewOrder(new Order(instrument, s_account, Side.Buy, OrderType.Limit, 1, OrderSource.Manual, null, Price.Empty)));
                Assert.Equal(new[] { "submitted", "action rejected " + (int)OrderAction.Delete, "filled 2" }, events);
            }
        }

        [Fact]
        public void ExternalOrdersAndManualFillsCountInThePosition()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("GC", 0.1);
                var external = new Order("X7", DateTime.Now, instrument, s_account, Side.Sell, OrderType.Limit, SimpleOrderStatus.Working, 4, 4, instrument.GetPrice("1800"), Price.Empty, TimeInForce.GTC, OrderSource.ExternalSource);
                Assert.Equal(OrderStatus.Working, external.Status);
                Assert.True(instrument.AddOrder(external, true));
                Assert.False(instrument.AddOrder(external, true));

                var manual = instrument.AddManualFill(instrument.GetPrice("1799.9"), 3, Side.Buy, s_account);
                Assert.Equal(OrderStatus.Filled, manual.Status);
                var position = Core.PositionManager[instrument][s_account];
                Assert.Equal(4, position.WorkingAskQuantity);
                Assert.Equal(3, position.NetPosition);
            }
        }
    }
}
