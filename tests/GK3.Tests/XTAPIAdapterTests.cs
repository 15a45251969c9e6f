using System;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using JALVANEX;
using Xunit;
using Xunit.Abstractions;

namespace GK3.Tests
{
    /// <summary>
    /// The XTAPI adapter (part 014) as the program runs it: found in Adapters/XTAPI by the core's
    /// AdapterManager, launched on its own thread, trading through the gateway stand-in.
    /// </summary>
    [Collection("Core")]
    public class XTAPIAdapterTests : IDisposable
    {
        private readonly ITestOutputHelper _output;
        private readonly InMemoryLog _log = new InMemoryLog(Encoding.UTF8);
        private readonly IDisposable _core;
        private readonly AdapterInfo _adapter;

        public XTAPIAdapterTests(ITestOutputHelper output)
        {
            _output = output;
            // The core tests leave the core running; these tests start it with their own session and log.
            Core.Stop();
            _core = Core.Start(new UserSession("trader", "secret", new byte[128]), new OneLog(_log));
            _adapter = Core.AdapterManager.Adapters["XTAPI"];
            _adapter.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value = false;
        }

        public void Dispose()
        {
            _adapter.Disconnect();
            _core.Dispose();
            _output.WriteLine(_log.Contents);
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
            WaitFor(() => instrument.DirectBid.IsValid && instrument.Depth != null, "prices and depth");

            Assert.Equal(InstrumentType.Future, instrument.Type);
            Assert.Equal("ES Dec30", instrument.ShortDescription);
            Assert.True(instrument.DirectAsk.Decimal.Value > instrument.DirectBid.Decimal.Value);
            Assert.Equal(0.25, instrument.GetPrice(instrument.DirectBid, 1).Decimal.Value - instrument.DirectBid.Decimal.Value, 6);
        }

        private sealed class OneLog : ILogManager
        {
            private readonly ILog _log;
            public OneLog(ILog log) { _log = log; }
            public ILog GetLogger(Assembly repositoryAssembly, string name) { return _log; }
            public ILog GetLogger(Assembly repositoryAssembly, Type type) { return _log; }
            public ILog GetLogger(string repository, string name) { return _log; }
            public ILog GetLogger(string repository, Type type) { return _log; }
        }
    }
}
