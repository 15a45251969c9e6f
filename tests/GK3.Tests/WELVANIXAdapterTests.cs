using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using JALVANEX;
using T4;
using T4.Messages;
using Xunit;
using Xunit.Abstractions;
using OrderSource = BRINENOR.CALRAREN.Enumeration.OrderSource;
using OrderStatus = T4.OrderStatus;
using OrderType = BRINENOR.CALRAREN.Enumeration.OrderType;

namespace GK3.Tests
{
    /// <summary>
    /// The broker adapter (part 001) as the program runs it: found in Adapters/WELVANIX by the core,
    /// launched with the adapter login data of the account stand-in, which hold no licence.
    /// </summary>
    [Collection("Core")]
    public class WELVANIXAdapterTests : IClassFixture<UserSessionTests.AccountService>, IDisposable
    {
        private readonly ITestOutputHelper _output;
        private readonly InMemoryLog _log = new InMemoryLog(Encoding.UTF8);
        private readonly IDisposable _core;
        private readonly AdapterInfo _adapter;

        public WELVANIXAdapterTests(UserSessionTests.AccountService service, ITestOutputHelper output)
        {
            _output = output;
            AdapterManager.WELVANIXLoginData = null;
            // The core tests leave the core running; these tests start it with their own session and log.
            Core.Stop();
            _core = Core.Start(service.LogIn("trader"), new OneLog(_log));
            _adapter = Core.AdapterManager.Adapters["WELVANIX"];
        }

        public void Dispose()
        {
            _adapter.Disconnect();
            _core.Dispose();
            _output.WriteLine(_log.Contents);
        }

        [Fact]
        public void LaunchFromWorkspaceEndsAtTheLicenceCheck()
        {
            var launched = new ManualResetEvent(false);
            Core.AdapterManager.LaunchAttemptComplete += (sender, e) => launched.Set();
            var starts = 0;
            Core.AdapterManager.InstrumentsStartLoading += (sender, e) => starts++;
            var item = _adapter.ToWorkspace();
            item.Launched = true;
            // a later entry, whose default account tells that the first one is done with
            var next = Core.AdapterManager.Adapters["XTAPI"].ToWorkspace();
            next.DefaultAccount = new Account("NEXT");
            Core.AdapterManager.FromWorkspace(new[] { item, next });
            Assert.True(launched.WaitOne(20000), "the launch did not end");
            Assert.Null(_adapter.Runtime);
            Assert.True(SpinWait.SpinUntil(() => Core.AdapterManager.Adapters["XTAPI"].DefaultAccount == next.DefaultAccount, 10000), "the next entry");
            // an entry that did not launch starts no loading of instruments, which nothing would end
            Assert.Equal(0, starts);
            Assert.Contains("AdapterException: License ID formatted incorrectly", _log.Contents);
            Assert.Equal("SIMFIRM", _adapter.OfflineConfigFields.Single(x => x.Name == "Firm").Value);

            // The adapter can be launched again, and ends the same way.
            Assert.False(_adapter.Connect());
            Assert.Equal(2, _log.Contents.Split(new[] { "AdapterException: License ID formatted incorrectly" }, StringSplitOptions.None).Length - 1);
        }
    }

    /// <summary>
    /// Part 001 behind the licence check, through its own classes as the core drives them, with
    /// part 011 handed the broker's messages (see WELVANIXBroker).
    /// </summary>
    [Collection("Core")]
    public class WELVANIXBrokerTests : IDisposable
    {
        private readonly ITestOutputHelper _output;
        private readonly InMemoryLog _log = new InMemoryLog(Encoding.UTF8);
        private readonly IDisposable _core;
        private readonly AdapterInfo _adapter;

        /// <summary>
        /// The tests use the broker API where the adapter loads it from.
        /// </summary>
        static WELVANIXBrokerTests()
        {
            var folder = Path.Combine(Path.GetDirectoryName(typeof(Core).Assembly.Location), "Adapters", "WELVANIX");
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                var file = Path.Combine(folder, new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(file) ? Assembly.LoadFrom(file) : null;
            };
        }

        public WELVANIXBrokerTests(ITestOutputHelper output)
        {
            _output = output;
            Core.Stop();
            _core = Core.Start(new UserSession("trader", "secret", new byte[128]), new OneLog(_log));
            _adapter = Core.AdapterManager.Adapters["WELVANIX"];
        }

        public void Dispose()
        {
            _core.Dispose();
            _output.WriteLine(_log.Contents);
        }

        /// <summary>
        /// The core's launch stops at the licence check; behind it the broker logs the user in.
        /// </summary>
        private WELVANIXBroker LogIn()
        {
            Assert.False(_adapter.Connect());
            var broker = new WELVANIXBroker(_adapter);
            broker.LogIn(Config());
            return broker;
        }

        /// <summary>
        /// The adapter's settings as the core makes them from the adapter's configuration fields.
        /// </summary>
        private object Config()
        {
            var type = Assembly.LoadFrom(_adapter.AssemblyFile).GetType("BRINENOR.GK3.Adapters.WELVANIX_Adapter.WELVANIXConfig");
            var config = Activator.CreateInstance(type, true);
            foreach (var field in _adapter.OfflineConfigFields)
            {
                var property = type.GetProperty(field.Name);
                property.SetValue(config, property.PropertyType.IsEnum ? Enum.ToObject(property.PropertyType, field.Value) : field.Value);
            }
            type.GetProperty("UserID").SetValue(config, "trader");
            return config;
        }

        private static readonly InstrumentIdentifier s_future = new InstrumentIdentifier("WELVANIX", new[]
        {
            new InstrumentIdentifier.Facet("CME_Eq"), new InstrumentIdentifier.Facet("ES"), new InstrumentIdentifier.Facet("ESZ30")
        });

        /// <summary>
        /// The future's book, as tick and volume pairs: bids, then offers with negative ticks.
        /// </summary>
        private static object Book(params int[] levels)
        {
            var book = new MsgMarketDepth { MarketID = "ESZ30", Mode = MarketMode.Open, Time = DateTime.Now };
            for (var i = 0; i < levels.Length; i += 2)
                (levels[i] > 0 ? book.Bids : book.Offers).Add(new MsgMarketDepth.DepthItem { Ticks = Math.Abs(levels[i]), Volume = levels[i + 1] });
            return book;
        }

        [Fact]
        public void MarketIsMappedToAnInstrumentWithPricesAndDepth()
        {
            using (var broker = LogIn())
            {
                var instrument = _adapter.OpenInstrument(s_future);
                broker.ServeFuture();
                broker.ServeDepth(Book(400000, 5, 399975, 8, -400025, 3), () => instrument.DirectBid.IsValid);

                Assert.Equal(InstrumentType.Future, instrument.Type);
                Assert.Equal(InstrumentStatus.Open, instrument.Status);
                Assert.Equal(new DateTime(2030, 12, 20), instrument.Expiry);
                Assert.Equal(0.25, instrument.PriceIncrement);
                Assert.Equal(new[] { 4000.0, 4000.25, 5, 3 }, new[] { instrument.DirectBid.Decimal.Value, instrument.DirectAsk.Decimal.Value, instrument.DirectBidQuantity, instrument.DirectAskQuantity });
                Assert.Null(instrument.Depth);

                // A request for quotes on the market reaches the instrument.
                string rfq = null;
                instrument.RequestForQuote += (sender, e) => rfq = e.Side + " " + e.Quantity;
                broker.Reply(new MsgMarketRFQ { MarketID = "ESZ30", RFQID = "R1", BuySell = BuySell.Sell, Volume = 7 });
                WELVANIXBroker.WaitFor(() => rfq != null, "the request for quotes");
                Assert.Equal("Sell 7", rfq);

                // Watching the book asks the broker for all levels.
                instrument.DepthUpdated += (sender, e) => { };
                broker.ServeDepth(Book(400000, 5, 399975, 8, -400025, 3, -400050, 9), () => instrument.Depth != null && instrument.Depth.DirectAsk.Count == 2);
                Assert.Equal(new[] { "4000.00=5", "3999.75=8" }, instrument.Depth.DirectBid.Select(x => x.Key.ToString() + "=" + x.Value));
                Assert.Equal(new[] { "4000.25=3", "4000.50=9" }, instrument.Depth.DirectAsk.Select(x => x.Key.ToString() + "=" + x.Value));
            }
        }

        [Fact]
        public void LoginGivesTheBrokersAccounts()
        {
            using (LogIn())
                Assert.Equal(new[] { "A1" }, _adapter.Accounts.Select(x => x.Identifier));
        }

        /// <summary>
        /// The future, open with a book of 4000.00 bid and 4000.25 offered.
        /// </summary>
        private IInstrument OpenFuture(WELVANIXBroker broker)
        {
            var instrument = _adapter.OpenInstrument(s_future);
            broker.ServeFuture();
            broker.ServeDepth(Book(400000, 5, -400025, 3), () => instrument.DirectBid.IsValid);
            return instrument;
        }

        [Fact]
        public void OrderIsSentRevisedAndPulledWithTheBrokersMessages()
        {
            using (var broker = LogIn())
            {
                var instrument = OpenFuture(broker);
                var order = new Order(instrument, _adapter.Accounts[0], Side.Buy, OrderType.Limit, 10, OrderSource.Manual, null, instrument.GetPrice("3999.75"));
                var position = Core.PositionManager[instrument][order.Account];

                Assert.True(instrument.NewOrder(order));
                var submission = broker.Sent<MsgOrderSubmission2>();
                Assert.Equal(new object[] { "A1", "ESZ30", BuySell.Buy, PriceType.Limit, TimeType.GoodTillCancelled, 10, 399975 },
                             new object[] { submission.AccountID, submission.MarketID, submission.Orders[0].BuySell, submission.Orders[0].PriceType, submission.Orders[0].TimeType, submission.Orders[0].Volume, submission.Orders[0].LimitTicks });
                var id = submission.Orders[0].UniqueID;
                Assert.Equal(id, order.NativeOrderID);
                broker.Reply(broker.OrderUpdate(id, OrderChange.SubmissionSuccess, OrderStatus.Working, 10, 10, 399975));
                // The order's state changes before its events reach the position.
                WELVANIXBroker.WaitFor(() => order.Status == BRINENOR.CALRAREN.Enumeration.OrderStatus.Acknowledged && position.WorkingBidQuantity == 10, "the order to work");

                Assert.True(order.Replace(8, instrument.GetPrice("4000.00")));
                var revision = broker.Sent<MsgOrderRevision2>();
                Assert.Equal(new object[] { id, 8, 400000 }, new object[] { revision.Orders[0].UniqueID, revision.Orders[0].Volume, revision.Orders[0].LimitTicks });
                broker.Reply(broker.OrderUpdate(id, OrderChange.RevisionSuccess, OrderStatus.Working, 8, 8, 400000));
                WELVANIXBroker.WaitFor(() => order.LimitPrice.Decimal == 4000.0 && !order.IsPending && position.WorkingBidQuantity == 8, "the revision");

                Assert.True(order.Cancel());
                Assert.Equal(id, broker.Sent<MsgOrderPull2>().Orders[0].UniqueID);
                broker.Reply(broker.OrderUpdate(id, OrderChange.PullSuccess, OrderStatus.Finished, 8, 0, 400000));
                WELVANIXBroker.WaitFor(() => order.Status == BRINENOR.CALRAREN.Enumeration.OrderStatus.Cancelled && position.WorkingBidQuantity == 0, "the pull");

                // An order that the broker refuses is rejected with its reason.
                var refused = new Order(instrument, order.Account, Side.Buy, OrderType.Limit, 99, OrderSource.Manual, null, instrument.GetPrice("3999.75"));
                string reason = null;
                instrument.OrderRejected += (sender, e) => reason = e.Message;
                Assert.True(instrument.NewOrder(refused));
                var update = (MsgOrderUpdateMulti)broker.OrderUpdate(broker.Sent<MsgOrderSubmission2>().Orders[0].UniqueID, OrderChange.SubmissionRejected, OrderStatus.Rejected, 99, 0, 399975);
                ((MsgOrderUpdate)update[0]).StatusDetail = "Volume over the limit";
                broker.Reply(update);
                WELVANIXBroker.WaitFor(() => reason != null, "the rejection");
                Assert.Equal("Volume over the limit", reason);
                Assert.Equal(BRINENOR.CALRAREN.Enumeration.OrderStatus.Rejected, refused.Status);
            }
        }

        [Fact]
        public void FillsReachTheCoresOrderAndPosition()
        {
            using (var broker = LogIn())
            {
                var instrument = OpenFuture(broker);
                var order = new Order(instrument, _adapter.Accounts[0], Side.Buy, OrderType.Limit, 10, OrderSource.Manual, null, instrument.GetPrice("4000.25"));
                var position = Core.PositionManager[instrument][order.Account];
                Assert.True(instrument.NewOrder(order));
                var id = broker.Sent<MsgOrderSubmission2>().Orders[0].UniqueID;
                broker.Reply(broker.OrderUpdate(id, OrderChange.SubmissionSuccess, OrderStatus.Working, 10, 10, 400025));

                broker.Reply(broker.Trade(id, 4, 400025, 6, 4));
                // The order's state changes before its events reach the position.
                WELVANIXBroker.WaitFor(() => order.FillQuantity == 4 && position.WorkingBidQuantity == 6 && position.FilledBidQuantity == 4, "the first fill");

                broker.Reply(broker.Trade(id, 6, 400000, 0, 10));
                WELVANIXBroker.WaitFor(() => order.FillQuantity == 10 && position.NetPosition == 10 && position.WorkingBidQuantity == 0, "the second fill");
                Assert.Equal(BRINENOR.CALRAREN.Enumeration.OrderStatus.Filled, order.Status);
            }
        }
    }

    /// <summary>
    /// All loggers of the core write to one log.
    /// </summary>
    sealed class OneLog : ILogManager
    {
        private readonly ILog _log;
        public OneLog(ILog log) { _log = log; }
        public ILog GetLogger(Assembly repositoryAssembly, string name) { return _log; }
        public ILog GetLogger(Assembly repositoryAssembly, Type type) { return _log; }
        public ILog GetLogger(string repository, string name) { return _log; }
        public ILog GetLogger(string repository, Type type) { return _log; }
    }
}
