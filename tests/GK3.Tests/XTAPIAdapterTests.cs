using System;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// The XTAPI adapter (part 014) as the program runs it: found in Adapters/XTAPI by the core's
    /// AdapterManager, launched on its own thread, trading through the gateway stand-in.
    /// </summary>
    [Collection("Core")]
    public class XTAPIAdapterTests : IDisposable
    {
        private readonly AdapterInfo _adapter;

        public XTAPIAdapterTests()
        {
            CoreTestAdapter.StartCore();
            _adapter = Core.AdapterManager.Adapters["XTAPI"];
            _adapter.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value = false;
        }

        public void Dispose()
        {
            _adapter.Disconnect();
        }

        private static InstrumentIdentifier Future(string contract)
        {
            return new InstrumentIdentifier("XTAPI", new[]
            {
                new InstrumentIdentifier.Facet("CME"), new InstrumentIdentifier.Facet("FUTURE", "Future"),
                new InstrumentIdentifier.Facet("ES"), new InstrumentIdentifier.Facet(contract)
            });
        }

        private static void WaitFor(Func<bool> condition, string what)
        {
            for (var end = DateTime.Now.AddSeconds(10); !condition(); Thread.Sleep(50))
                if (DateTime.Now > end)
                    throw new TimeoutException("Waited in vain for " + what);
        }

        [Fact]
        public void LaunchedAdapterOpensInstrumentWithPricesAndDepth()
        {
            Assert.True(_adapter.Connect());
            WaitFor(() => _adapter.Accounts != null, "the customer list");
            Assert.Equal(new[] { "SIM", "HOUSE" }, _adapter.Accounts.Select(x => x.Identifier));

            var instrument = _adapter.OpenInstrument(Future("ES Dec30"));
            WaitFor(() => Found(((Instrument)instrument).AdapterInstrument) && instrument.DirectBid.IsValid && instrument.Depth != null, "prices and depth");

            Assert.Equal(InstrumentType.Future, instrument.Type);
            Assert.Equal("ES Dec30", instrument.ShortDescription);
            Assert.True(instrument.DirectAsk.Decimal.Value > instrument.DirectBid.Decimal.Value);
            Assert.Equal(0.25, instrument.GetPrice(instrument.DirectBid, 1).Decimal.Value - instrument.DirectBid.Decimal.Value, 6);
        }

        private IInstrument OpenWithPrices(string contract)
        {
            Assert.True(_adapter.Connect());
            var instrument = _adapter.OpenInstrument(Future(contract));
            // The instrument stays open in the core across connections: its adapter instrument of this connection must be found.
            WaitFor(() => Found(((Instrument)instrument).AdapterInstrument) && instrument.DirectBid.IsValid && instrument.DirectAsk.IsValid && _adapter.Accounts != null, "prices and accounts");
            return instrument;
        }

        internal static bool Found(IAdapterInstrument adapterInstrument)
        {
            return adapterInstrument != null && (DiscoveryState)adapterInstrument.GetType().GetProperty("DiscoveryState").GetValue(adapterInstrument) == DiscoveryState.Subscribed;
        }

        [Fact]
        public void OrderIsPlacedChangedAndCancelled()
        {
            var instrument = OpenWithPrices("ES Dec30");
            var far = instrument.GetPrice(instrument.DirectAsk, 40);
            var order = new Order(instrument, new Account("SIM"), Side.Sell, OrderType.Limit, 2, OrderSource.Manual, "test", far);

            Assert.True(instrument.NewOrder(order));
            WaitFor(() => order.SimpleStatus == SimpleOrderStatus.Working, "the order working");
            Assert.Equal(2u, order.WorkingQuantity);

            var farther = instrument.GetPrice(far, 4);
            Assert.True(order.Replace(3, farther));
            WaitFor(() => order.BaseQuantity == 3 && order.LimitPrice.Decimal.Value == farther.Decimal.Value, "the order changed");

            Assert.True(order.Cancel());
            WaitFor(() => order.SimpleStatus == SimpleOrderStatus.Finished, "the order cancelled");
            Assert.Equal(OrderStatus.Cancelled, order.Status);
            Assert.False(order.Cancel());

            // A stop order has no limit price: its change is taken all the same.
            var stop = new Order(instrument, new Account("SIM"), Side.Buy, OrderType.Stop, 1, OrderSource.Manual, "test", Price.Empty, instrument.GetPrice(instrument.DirectAsk, 40), default(DateTime), TimeInForce.GTC, 0);
            Assert.True(instrument.NewOrder(stop));
            WaitFor(() => stop.SimpleStatus == SimpleOrderStatus.Working, "the stop order working");
            Assert.True(stop.Replace(2, stop.StopPrice));
            WaitFor(() => stop.BaseQuantity == 2, "the stop order changed");
            Assert.True(stop.Cancel());
            WaitFor(() => stop.SimpleStatus == SimpleOrderStatus.Finished, "the stop order cancelled");
        }

        [Fact]
        public void CrossingLimitOrderIsFilledIntoThePosition()
        {
            var instrument = OpenWithPrices("ES Dec30");
            var position = Core.PositionManager.Attach(instrument)[new Account("HOUSE")];
            var before = position.NetPosition;
            var order = new Order(instrument, new Account("HOUSE"), Side.Buy, OrderType.Limit, 1, OrderSource.Manual, "test", instrument.GetPrice(instrument.DirectAsk, 10));

            Assert.True(instrument.NewOrder(order));
            WaitFor(() => order.FillQuantity == 1, "the fill");
            WaitFor(() => order.SimpleStatus == SimpleOrderStatus.Finished, "the order to finish");
            WaitFor(() => position.NetPosition == before + 1, "the position");
        }

        [Fact]
        public void PartlyFilledOrderFirstSeenInTheOrderSetWorksWhatIsLeft()
        {
            var instrument = OpenWithPrices("ES Dec30");
            var order = new Order(instrument, new Account("SIM"), Side.Buy, OrderType.Limit, 1000, OrderSource.Manual, "test", instrument.GetPrice(instrument.DirectAsk, 10));
            Assert.True(instrument.NewOrder(order));
            WaitFor(() => order.FillQuantity > 0, "a fill");
            var far = instrument.GetPrice(instrument.DirectBid, -40);
            Assert.True(order.Replace(1000, far));
            WaitFor(() => order.LimitPrice.Decimal.Value == far.Decimal.Value, "the order moved away");

            // A program that starts anew finds the order already partly filled in the gateway's order set.
            _adapter.Runtime.Adapter.GetType().GetMethod("ForgetOrder").Invoke(_adapter.Runtime.Adapter, new object[] { order });
            _adapter.Disconnect();
            OpenWithPrices("ES Dec30");
            Order found = null;
            WaitFor(() => (found = instrument.Orders.Values.FirstOrDefault(x => x.NativeOrderID == order.NativeOrderID && x != order)) != null, "the order found");
            Assert.Equal(1000u - order.FillQuantity, found.WorkingQuantity);
            Assert.False(found.StopPrice.IsValid);
            // Topped up by what is filled, the order works its former quantity again.
            Assert.True(found.Replace(1000 + order.FillQuantity, far));
            WaitFor(() => found.BaseQuantity == 1000 + order.FillQuantity, "the order topped up");
            Assert.Equal(1000u, found.WorkingQuantity);
            Assert.True(found.Cancel());
            WaitFor(() => found.SimpleStatus == SimpleOrderStatus.Finished, "the order cancelled");
        }

        [Fact]
        public void OrderOffTheTickIsRejected()
        {
            var instrument = OpenWithPrices("ES Dec30");
            var order = new Order(instrument, new Account("SIM"), Side.Buy, OrderType.Limit, 1, OrderSource.Manual, "test", Price.Create(instrument, "4000.10", 4000.10));

            Assert.True(instrument.NewOrder(order));
            WaitFor(() => order.SimpleStatus == SimpleOrderStatus.Rejected, "the rejection");
        }

        [Fact]
        public void AdapterLaunchedAgainWhileTheClosedOneStillEndsStaysLaunched()
        {
            Assert.True(_adapter.Connect());
            IAdapterRuntime closed = _adapter.Runtime;
            using (var go = new ManualResetEvent(false))
            {
                // The closed adapter's thread is held at its end (a busy machine) until the adapter is launched again.
                closed.Adapter.Closing += (sender, e) => Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Send, new Action(() => go.WaitOne()));
                _adapter.Disconnect();
                Assert.True(_adapter.Connect());
                go.Set();
                closed.Dispatcher.Thread.Join();
            }
            Assert.NotNull(_adapter.Runtime);

            // An adapter named apart from its assembly (the name of its thread) ends its thread as well when closed.
            _adapter.Disconnect();
            var renamed = new AdapterInfo(Core.AdapterManager, new AdapterInfo.Data
            {
                AssemblyFile = _adapter.AssemblyFile, AssemblyName = _adapter.AssemblyName, Name = "XTAPI renamed",
                OfflineConfigFields = _adapter.OfflineConfigFields, Service = _adapter.Service
            });
            Assert.True(renamed.Connect());
            var thread = renamed.Runtime.Dispatcher.Thread;
            renamed.Disconnect();
            Assert.True(thread.Join(10000), "the renamed adapter's thread ends");
        }

        [Fact]
        public void UnknownInstrumentIsReportedNotFound()
        {
            Assert.True(_adapter.Connect());
            var instrument = _adapter.OpenInstrument(Future("ES Jan99"));
            WaitFor(() => instrument.DiscoveryState == DiscoveryState.NotFound, "not found");
        }
    }
}
