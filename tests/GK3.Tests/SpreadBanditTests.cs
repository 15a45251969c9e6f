using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using BRINENOR;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.SpreadBandit;
using Xunit;
using Leg = BRINENOR.SpreadBandit.Leg;

namespace GK3.Tests
{
    /// <summary>
    /// The spread engine on two legs of the test adapter: A bought and B sold for each spread lot
    /// bought, priced A - B, quoting on A and hedging on B.
    /// </summary>
    [Collection("Core")]
    public class SpreadBanditTests : IDisposable
    {
        private static readonly Account s_legAccount = new Account("L1");
        private static readonly Account s_spreadAccount = new Account("S1");
        private readonly CoreTestAdapter _adapter;
        private readonly SpreadBanditCore _core;
        private readonly Instrument _a, _b;

        public SpreadBanditTests()
        {
            CoreTestAdapter.StartCore();
            _adapter = new CoreTestAdapter();
            var name = Guid.NewGuid().ToString("N");
            _a = _adapter.Open("A" + name, 0.25);
            _b = _adapter.Open("B" + name, 0.25);
            var log = Log.ByName("SpreadBanditTests");
            _core = new SpreadBanditCore(log, log);
            // A: bids 100.00 x 5, 99.75 x 10; asks 100.25 x 3, 100.50 x 10
            // B: bids 98.00 x 4, 97.75 x 10; asks 98.25 x 6, 98.50 x 10
            SetBook(_a, new[] { 100.00, 5, 99.75, 10 }, new[] { 100.25, 3, 100.50, 10 });
            SetBook(_b, new[] { 98.00, 4, 97.75, 10 }, new[] { 98.25, 6, 98.50, 10 });
        }

        public void Dispose()
        {
            _core.Dispose();
            _adapter.Dispose();
        }

        private static KeyValuePair<Price, uint>[] Levels(Instrument instrument, double[] levels)
        {
            return Enumerable.Range(0, levels.Length / 2)
                .Select(i => new KeyValuePair<Price, uint>(instrument.GetPrice(PriceDecimal.Default(levels[2 * i]), RoundingOption.Nearest), (uint)levels[2 * i + 1]))
                .ToArray();
        }

        internal static void SetBook(Instrument instrument, double[] bids, double[] asks)
        {
            var bid = Levels(instrument, bids);
            var ask = Levels(instrument, asks);
            var writer = instrument.Writer;
            writer.Bid = bid[0].Key;
            writer.BidQuantity = bid[0].Value;
            writer.Ask = ask[0].Key;
            writer.AskQuantity = ask[0].Value;
            writer.Depth = new DepthLists(ask, bid, new KeyValuePair<Price, uint>[0], new KeyValuePair<Price, uint>[0]);
        }

        private SpreadInstrument NewSpread(PriceDisplayMode mode = PriceDisplayMode.Decimal, bool quoteB = false)
        {
            var legs = new List<Leg>
            {
                new Leg(_a, s_legAccount, true, 1, 1, 1.0, 1),
                new Leg(_b, s_legAccount, quoteB, 1, -1, -1.0, 1),
            };
            var identifier = new InstrumentIdentifier("Spreader", new[] { new InstrumentIdentifier.Facet("CAL" + Guid.NewGuid().ToString("N")) });
            var spread = new SpreadInstrument(_core, identifier, legs, 2, mode, new SingleElement<Account>(s_spreadAccount));
            Assert.True(Core.InstrumentSet.AddInstrument(spread));
            return spread;
        }

        private static Order WorkingOrder(Instrument leg)
        {
            return leg.Orders.Values.Single(x => x.SimpleStatus != SimpleOrderStatus.Finished);
        }

        private static Order BuyTwoAtTwo(SpreadInstrument spread)
        {
            var order = new Order(spread, s_spreadAccount, Side.Buy, OrderType.Limit, 2, OrderSource.Manual, null, spread.GetPrice("2.00"));
            Assert.True(spread.NewOrder(order));
            return order;
        }

        [Fact]
        public void SpreadIsPricedFromTheLegsBooks()
        {
            var spread = NewSpread();

            Assert.Equal(0.25, spread.PriceIncrement);
            Assert.Equal("1.75", spread.MergedBid.String);
            Assert.Equal(5u, spread.MergedBidQuantity);
            Assert.Equal("2.25", spread.MergedAsk.String);
            Assert.Equal(3u, spread.MergedAskQuantity);
            // the books are walked together; a leg left with part of a lot takes it to its next level
            Assert.Equal(new[] { "2.25 x 3", "2.50 x 1", "2.75 x 9" }, spread.Depth.DirectAsk.Select(x => x.Key + " x " + x.Value));
            Assert.Equal(new[] { "1.75 x 5", "1.50 x 1", "1.25 x 9" }, spread.Depth.DirectBid.Select(x => x.Key + " x " + x.Value));

            SetBook(_b, new[] { 98.25, 4 }, new[] { 98.50, 6 });
            Assert.Equal("1.50", spread.MergedBid.String);
            Assert.Equal("2.00", spread.MergedAsk.String);
            Assert.Equal(3u, spread.MergedAskQuantity);
        }

        [Fact]
        public void PricesAreWrittenAndReadUnderEachDisplayMode()
        {
            _a.Writer.PriceIncrement = 0.0025;
            _b.Writer.PriceIncrement = 0.0025;
            var full = NewSpread(PriceDisplayMode.FractionalFull);
            var numerator = NewSpread(PriceDisplayMode.FractionalNumeratorOnly);
            var @decimal = NewSpread(PriceDisplayMode.Decimal);
            Func<SpreadInstrument, double, string> text = (spread, value) => spread.GetPrice(PriceDecimal.Default(value), RoundingOption.Nearest).String;

            Assert.Equal(new[] { "4 + 3 / 400", "3 / 400", "0", "-3 / 400", "-4 - 3 / 400" }, new[] { 4.0075, 0.0075, 0, -0.0075, -4.0075 }.Select(x => text(full, x)));
            Assert.Equal(new[] { "4 + 3", "0 + 3", "0", "0 - 3", "-4 - 3" }, new[] { 4.0075, 0.0075, 0, -0.0075, -4.0075 }.Select(x => text(numerator, x)));
            Assert.Equal("4.50", text(@decimal, 4.5));
            Assert.Equal(-4.0075, full.GetPrice("-4 - 3 / 400").Decimal.Value, 9);
            Assert.Equal(4.0075, numerator.GetPrice("4 + 3").Decimal.Value, 9);
            Assert.Equal(4.0050, full.GetPrice("4.006", RoundingOption.Down).Decimal.Value, 9);
        }

        [Fact]
        public void OrderOnTheSpreadQuotesOnTheActiveLeg()
        {
            var spread = NewSpread();
            var order = BuyTwoAtTwo(spread);

            Assert.Equal(SimpleOrderStatus.Working, order.SimpleStatus);
            Assert.Same(order, spread.Orders[order.OrderID]);
            // B is sold where 2 lots can be had (98.00), so A is bid 2.00 + 98.00
            var quote = WorkingOrder(_a);
            Assert.Equal(Side.Buy, quote.Side);
            Assert.Equal(2u, quote.BaseQuantity);
            Assert.Equal("100.00", quote.LimitPrice.String);
            Assert.Equal(OrderSource.Spreader, quote.Source);
            Assert.Empty(_b.Orders);

            // B's bid moves up: the quote is asked to follow
            quote.DoSubmitted();
            SetBook(_b, new[] { 98.25, 4 }, new[] { 98.50, 6 });
            Assert.True(quote.IsPending);
        }

        [Fact]
        public void QuoteFillIsHedgedOnTheOtherLegAndFillsTheSpread()
        {
            var spread = NewSpread();
            var order = BuyTwoAtTwo(spread);
            var quote = WorkingOrder(_a);
            quote.DoSubmitted();

            quote.ProcessFill(new FillData(quote, "Q1", DateTime.Now, 2, quote.LimitPrice), 0);
            // sold at B's bid, paying up one tick
            var hedge = WorkingOrder(_b);
            Assert.Equal(Side.Sell, hedge.Side);
            Assert.Equal(2u, hedge.BaseQuantity);
            Assert.Equal("97.75", hedge.LimitPrice.String);
            Assert.Equal(0u, order.FillQuantity);

            hedge.DoSubmitted();
            hedge.ProcessFill(new FillData(hedge, "H1", DateTime.Now, 2, _b.GetPrice("98.00")), 0);
            Assert.Equal(2u, order.FillQuantity);
            Assert.Equal(OrderStatus.Filled, order.Status);
            Assert.Equal(2, Core.PositionManager[spread][s_spreadAccount].NetPosition);
            Assert.DoesNotContain(_a.Orders.Values, x => x.SimpleStatus != SimpleOrderStatus.Finished);
        }

        [Fact]
        public void BothQuotesFilledInOneGoFillTheSpreadOnlyOnce()
        {
            var spread = NewSpread(quoteB: true);
            var order = new Order(spread, s_spreadAccount, Side.Buy, OrderType.Limit, 1, OrderSource.Manual, null, spread.GetPrice("2.00"));
            Assert.True(spread.NewOrder(order));
            var quotes = new[] { WorkingOrder(_a), WorkingOrder(_b) };
            foreach (var quote in quotes)
                quote.DoSubmitted();

            foreach (var quote in quotes)
                quote.ProcessFill(new FillData(quote, "Q" + quote.OrderID, DateTime.Now, 1, quote.LimitPrice), 0);
            // then the legs' hedges, and the lot of B that its quote sold beyond the order is bought back
            foreach (var legOrder in _a.Orders.Values.Concat(_b.Orders.Values).Where(x => x.SimpleStatus != SimpleOrderStatus.Finished).ToList())
            {
                legOrder.DoSubmitted();
                legOrder.ProcessFill(new FillData(legOrder, "H" + legOrder.OrderID, DateTime.Now, legOrder.BaseQuantity, legOrder.LimitPrice), 0);
            }
            Assert.Equal(OrderStatus.Filled, order.Status);
            Assert.Equal(1u, order.FillQuantity);
            Assert.Equal(0u, order.WorkingQuantity);
            Assert.Equal(1, Core.PositionManager[_a][s_legAccount].NetPosition);
            Assert.Equal(-1, Core.PositionManager[_b][s_legAccount].NetPosition);
        }

        [Fact]
        public void CancelPullsTheQuotesThenDeletesTheOrder()
        {
            var spread = NewSpread();
            var order = BuyTwoAtTwo(spread);
            var quote = WorkingOrder(_a);
            quote.DoSubmitted();

            Assert.True(order.Cancel());
            Assert.True(quote.IsPending);
            Assert.Equal(SimpleOrderStatus.Working, order.SimpleStatus);

            quote.DoDeleted();
            Assert.Equal(OrderStatus.Cancelled, order.Status);
            Assert.Equal(0u, order.WorkingQuantity);
            Assert.False(spread.CancelOrder(order));
        }

        [Fact]
        public void DisposeFreesTheLegsAndStopsPricing()
        {
            var spread = NewSpread();
            Assert.Equal(2, _a.LeaseStore.GetLessees().Count(x => x is Leg) + _b.LeaseStore.GetLessees().Count(x => x is Leg));

            spread.Dispose();
            Assert.Empty(_a.LeaseStore.GetLessees().OfType<Leg>());
            SetBook(_b, new[] { 98.25, 4 }, new[] { 98.50, 6 });
            Assert.Equal("1.75", spread.MergedBid.String);
            Assert.False(spread.NewOrder(new Order(spread, s_spreadAccount, Side.Buy, OrderType.Limit, 1, OrderSource.Manual, null, Price.Empty)));
        }

        [Fact]
        public void SpreadIsSavedAndStartedAgainWhenRead()
        {
            var spread = NewSpread(PriceDisplayMode.FractionalNumeratorOnly);
            var serializer = new DataContractSerializer(typeof(SpreadInstrument), new[] { typeof(Instrument), typeof(IdentityPriceModel) });
            var stream = new MemoryStream();
            serializer.WriteObject(stream, spread);
            stream.Position = 0;

            var read = (SpreadInstrument)serializer.ReadObject(stream);
            Assert.Equal(spread.Identifier, read.Identifier);
            Assert.Equal(PriceDisplayMode.FractionalNumeratorOnly, read.PriceDisplayMode);
            Assert.Equal(2u, read.NativeDecimals);
            Assert.Equal(s_spreadAccount, read.Accounts[0]);
            Assert.Equal(new[] { 1, -1 }, read.Legs.Select(x => x.OrderMultiplier));
            read.Dispose();
        }
    }
}
