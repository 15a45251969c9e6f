using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using JALVANEX;

namespace GK3.Tests
{
    /// <summary>
    /// A broker adapter for the core tests, built on the core's adapter base classes the way the
    /// real adapters are: its instruments price on a grid of increments and take every order
    /// request, and a test plays the server through the order's own calls.
    /// </summary>
    sealed class CoreTestAdapter : AdapterBase<CoreTestAdapter.TestInstrument>
    {
        private static readonly object s_startMutex = new object();

        /// <summary>
        /// Starts the core once for the whole test run.
        /// </summary>
        public static void StartCore()
        {
            lock (s_startMutex)
            {
                if (Core.IsActive)
                    return;
                Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(typeof(Core).Assembly.Location), "Adapters"));
                var modulus = new RSACryptoServiceProvider(1024).ExportParameters(false).Modulus;
                Core.Start(new UserSession("user", "password", modulus), null);
            }
        }

        public CoreTestAdapter()
            : base(new AdapterInfo(Core.AdapterManager, new AdapterInfo.Data { Name = "TEST", ShortInstrumentDescriptionFormat = "{0}", LongInstrumentDescriptionFormat = "{0}" }))
        {
        }

        /// <summary>
        /// Opens an instrument on this adapter as AdapterInfo does for the program.
        /// </summary>
        public Instrument Open(string name, double priceIncrement)
        {
            var identifier = new InstrumentIdentifier("TEST", new[] { new InstrumentIdentifier.Facet(name) });
            var instrument = (Instrument)Info.AddOrUpdateInstrument(identifier, x => new TestInstrument(this, x), x => { });
            var adapterInstrument = (TestInstrument)instrument.AdapterInstrument;
            adapterInstrument.Writer.PriceIncrement = priceIncrement;
            adapterInstrument.Found();
            Core.InstrumentSet.AddInstrument(instrument);
            return instrument;
        }

        public override InstrumentFacet GetInstrumentFacet(InstrumentIdentifier basis) { return null; }
        public override void Close() { }
        public override void ForgetOrder(Order order) { }
        protected override TestInstrument CreateAdapterInstrument(IInstrumentAdapter instrument) { return new TestInstrument(this, instrument); }

        public sealed class TestInstrument : AdapterInstrumentBase<TestInstrument>
        {
            private static int s_nextNativeID;

            public TestInstrument(CoreTestAdapter adapter, IInstrumentAdapter instrument)
                : base(adapter)
            {
                instrument.AdapterInstrument = this;
            }

            public SubscriptionFrequency Frequency { get; private set; }
            public bool DepthEnabled { get; private set; }

            public void Found()
            {
                DiscoveryState = DiscoveryState.Discovered;
            }

            public void Quote(double bid, double ask)
            {
                Bid = GetPrice(bid, RoundingOption.Nearest);
                BidQuantity = 1;
                Ask = GetPrice(ask, RoundingOption.Nearest);
                AskQuantity = 1;
                OnUpdated();
            }

            public override void SetSubscription(SubscriptionFrequency frequency) { Frequency = frequency; }
            public override void EnableDepthUpdates() { DepthEnabled = true; }
            public override void DisableDepthUpdates() { DepthEnabled = false; }

            public override bool NewOrder(Order order)
            {
                if (!order.IsValid())
                    return false;
                // native IDs are unique across instruments, as the core's order set tells orders apart by them
                order.SetNew(DateTime.Now, "N" + System.Threading.Interlocked.Increment(ref s_nextNativeID));
                return true;
            }

            public override bool ReplaceOrder(Order order, uint quantity, Price limitPrice)
            {
                order.IsPending = true;
                return true;
            }

            public override bool CancelOrder(Order order)
            {
                order.IsPending = true;
                return true;
            }

            public override Price GetPrice(string price)
            {
                return GetPrice(price, RoundingOption.Exact);
            }

            public override Price GetPrice(string price, RoundingOption roundingOption)
            {
                double value;
                if (!double.TryParse(price, NumberStyles.Float, CultureInfo.InvariantCulture, out value))
                    return Price.Empty;
                return GetPrice(value, roundingOption);
            }

            /// <summary>
            /// Rounds to the increment: up, down or to the nearest; Exact takes only a value on the
            /// grid.
            /// </summary>
            public override Price GetPrice(double price, RoundingOption roundingOption)
            {
                var increment = Instrument.PriceIncrement;
                var steps = price / increment;
                switch (roundingOption)
                {
                    case RoundingOption.Up: steps = Math.Ceiling(steps - 1e-9); break;
                    case RoundingOption.Down: steps = Math.Floor(steps + 1e-9); break;
                    case RoundingOption.Nearest: steps = Math.Round(steps, MidpointRounding.AwayFromZero); break;
                    default:
                        if (Math.Abs(steps - Math.Round(steps)) > 1e-9)
                            return Price.Empty;
                        steps = Math.Round(steps);
                        break;
                }
                var value = steps * increment;
                return CreatePrice(value.ToString("0.00", CultureInfo.InvariantCulture), value);
            }

            public override Price GetPrice(Price price, int priceIncrements)
            {
                return GetPrice((double)price.Decimal + priceIncrements * Instrument.PriceIncrement, RoundingOption.Nearest);
            }
        }
    }
}
