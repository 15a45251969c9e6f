using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// Prices of an instrument of the core: parsed and rounded by the adapter, taken through the
    /// instrument's price model, and shown; and the depth lists an adapter writes.
    /// </summary>
    [Collection("Core")]
    public class CorePriceTests
    {
        public CorePriceTests()
        {
            CoreTestAdapter.StartCore();
        }

        [Fact]
        public void PricesAreParsedRoundedAndShownUnderThePriceModels()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("ZN", 0.25);
                var price = Price.Create(instrument, "100.13", RoundingOption.Up);
                Assert.Equal("100.25", price.ToString());
                Assert.Equal("100.25", price.ToString("d", CultureInfo.InvariantCulture));
                Assert.Equal(100.75, (double)(price + 2).Decimal);
                Assert.False(Price.Create(instrument, "abc").IsValid);

                // with exponent 2 a custom price is a hundred times the adapter's
                instrument.PriceModel = ExponentPriceModel.For(2);
                Assert.Equal(PriceDecimal.Custom(10025), price.Custom);
                Assert.Equal("100.25", instrument.GetPrice(PriceDecimal.Custom(10013), RoundingOption.Nearest).String);
                Assert.Equal("100.25", instrument.GetPrice(PriceDecimal.Custom(10013), Side.Sell).String);
                Assert.Equal("100.00", instrument.GetPrice(PriceDecimal.Custom(10013), Side.Buy).String);
                Assert.True(instrument.GetPrice(PriceDecimal.Custom(10050), RoundingOption.Exact).IsValid);
                Assert.False(instrument.GetPrice(PriceDecimal.Custom(10013), RoundingOption.Exact).IsValid);

                instrument.PriceModel = new MultiplierPriceModel(4);
                Assert.Equal("100.25", instrument.GetPrice(PriceDecimal.Custom(401), RoundingOption.Exact).String);
                Assert.Equal(401, (double)price.Custom);

                var other = adapter.Open("ZB", 0.25);
                Assert.Throws<ArgumentException>(() => price < other.GetPrice("100"));
                Assert.Equal(string.Empty, Price.Empty.ToString());
            }
        }

        [Fact]
        public void DepthListsMergeLevelsAndReachTheInstrumentsListeners()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("6E", 0.5);
                Func<double, Price> p = x => instrument.GetPrice(x.ToString(CultureInfo.InvariantCulture));
                Func<double, uint, KeyValuePair<Price, uint>> level = (x, q) => new KeyValuePair<Price, uint>(p(x), q);
                var depth = new DepthLists(
                    new[] { level(101, 5), level(100.5, 2) },
                    new[] { level(99, 4), level(99.5, 1) },
                    new[] { level(100.5, 3) },
                    new[] { level(100, 7) });

                Assert.Equal(new[] { 100.5, 101 }, depth.MergedAsk.Keys.Select(x => (double)x.Decimal));
                Assert.Equal(new uint[] { 5, 5 }, depth.MergedAsk.Values);
                Assert.Equal(new[] { 100, 99.5, 99 }, depth.MergedBid.Keys.Select(x => (double)x.Decimal));

                var adapterInstrument = (CoreTestAdapter.TestInstrument)instrument.AdapterInstrument;
                DepthLists received = null;
                BRINENOR.CALRAREN.Event.InstrumentDepthUpdatedEventHandler handler = (s, e) => received = e.Depth;
                instrument.DepthUpdated += handler;
                Assert.True(adapterInstrument.DepthEnabled);
                adapterInstrument.Writer.Depth = depth;
                Assert.Same(depth, received);
                Assert.Equal(7u, instrument.ImpliedBidQuantity);
                instrument.DepthUpdated -= handler;
                Assert.False(adapterInstrument.DepthEnabled);
            }
        }

        [Fact]
        public void InstrumentSavedInAWorkspaceComesBackWithItsPriceModelAndTakesQuotes()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("RTY", 0.1);
                instrument.PriceModel = ExponentPriceModel.For(1);
                var serializer = new DataContractSerializer(typeof(IInstrument[]), new[] { typeof(Instrument), typeof(ExponentPriceModel) }, int.MaxValue, false, true, null);
                var stream = new MemoryStream();
                serializer.WriteObject(stream, new IInstrument[] { instrument });
                stream.Position = 0;
                var loaded = (Instrument)((IInstrument[])serializer.ReadObject(stream))[0];

                Assert.Equal(instrument.Identifier, loaded.Identifier);
                var adapterInstrument = new CoreTestAdapter.TestInstrument(adapter, loaded);
                adapterInstrument.Writer.PriceIncrement = 0.1;
                adapterInstrument.Quote(2000, 2000.1);
                Assert.Equal(20001, (double)loaded.MergedAsk.Custom);
            }
        }

        [Fact]
        public void QuotesWrittenByTheAdapterReachTheInstrument()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var instrument = adapter.Open("YM", 1);
                var adapterInstrument = (CoreTestAdapter.TestInstrument)instrument.AdapterInstrument;
                var changed = new List<string>();
                var updates = 0;
                instrument.PropertyChanged += (s, e) => changed.Add(e.PropertyName);
                instrument.Updated += (s, e) => updates++;

                adapterInstrument.Quote(35000, 35001);
                Assert.Equal(35000, (double)instrument.MergedBid.Decimal);
                Assert.Equal(35001, (double)instrument.MergedAsk.Decimal);
                Assert.Contains(InstrumentProperties.MergedBid, changed);
                Assert.Equal(1, updates);
                Assert.Equal(DiscoveryState.Discovered, instrument.DiscoveryState);
                Assert.Equal(SubscriptionFrequency.Normal, adapterInstrument.Frequency);
            }
        }
    }
}
