using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using BRINENOR;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Forms;
using BRINENOR.GK3.Strategies;
using BRINENOR.SpreadBandit;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// Part 005's strategies on an instrument of the test adapter, run by the program's strategy
    /// manager on its strategy thread: the book stacker, the formula strategy, the spread built in
    /// the spread form and the strategy window. The test plays the exchange through the orders.
    /// </summary>
    [Collection("Core")]
    public class StrategyTests : IDisposable
    {
        private static readonly object s_managerMutex = new object();
        private static readonly Account s_account = new Account("A1");
        private readonly CoreTestAdapter _adapter;
        private readonly Instrument _instrument;

        public StrategyTests()
        {
            CoreTestAdapter.StartCore();
            lock (s_managerMutex)
                if (Program.StrategyManager == null)
                    typeof(Program).GetProperty("StrategyManager").SetValue(null, new StrategyManager());
            _adapter = new CoreTestAdapter();
            _instrument = _adapter.Open("S" + Guid.NewGuid().ToString("N"), 0.25);
            Quote(100, 100.25);
        }

        public void Dispose()
        {
            _adapter.Dispose();
        }

        private void Quote(double bid, double ask)
        {
            ((CoreTestAdapter.TestInstrument)_instrument.AdapterInstrument).Quote(bid, ask);
        }

        private static void WaitFor(Func<bool> condition, string what)
        {
            for (var end = DateTime.Now.AddSeconds(10); !condition(); Thread.Sleep(20))
            {
                Application.DoEvents();
                if (DateTime.Now > end)
                    throw new TimeoutException("Waited in vain for " + what);
            }
        }

        /// <summary>The instrument's orders not finished yet, as "Buy 1 @ 99.75".</summary>
        private string[] Live(Instrument instrument = null)
        {
            return (instrument ?? _instrument).Orders.Values.Where(x => x.SimpleStatus != SimpleOrderStatus.Finished)
                .OrderBy(x => x.OrderID.ToString()).Select(x => (x.Side == Side.Buy ? "Buy " : "Sell ") + x.BaseQuantity + " @ " + x.LimitPrice).ToArray();
        }

        private Order Working(Side side, string price)
        {
            return _instrument.Orders.Values.Single(x => x.SimpleStatus != SimpleOrderStatus.Finished && x.Side == side && x.LimitPrice.String == price);
        }

        private void AcknowledgeAll()
        {
            foreach (var order in _instrument.Orders.Values.Where(x => x.Status == OrderStatus.PendingSubmission).ToList())
                order.DoSubmitted();
        }

        private static void Fill(Order order)
        {
            order.ProcessFill(new FillData(order, Guid.NewGuid().ToString("N"), DateTime.Now, order.WorkingQuantity, order.LimitPrice), 0);
        }

        private BookStacker NewBookStacker(string midpoint, bool offsetOnce, BookStacker strategy = null)
        {
            strategy = strategy ?? Program.StrategyManager.Create<BookStacker>();
            strategy.Instruments.Primary = _instrument;
            strategy.Name = "BS";
            strategy.DefaultAccount = s_account;
            strategy.OrderType = OrderType.Limit;
            strategy.Sides = Side.Both;
            strategy.OrderCount = 2;
            strategy.OffsetOnce = offsetOnce;
            strategy.MidpointFormula = midpoint;
            strategy.IntervalFormula = "1";
            strategy.LotSizeFormula = "1";
            strategy.ProfitTargetFormula = "1";
            return strategy;
        }

        private void Enable(StrategyBase strategy, int orders)
        {
            strategy.Enable();
            WaitFor(() => Live().Length == orders, orders + " orders");
            Assert.Equal(StrategyStatus.Enabling, strategy.Status);
            AcknowledgeAll();
            WaitFor(() => strategy.Status == StrategyStatus.Enabled, "the strategy enabled");
        }

        [Fact]
        public void BookStackerQuotesItsLadderAndRestacksALevelWhenItsOffsetFills()
        {
            var strategy = NewBookStacker("100", true);
            // the ladder works once every level is acknowledged
            Enable(strategy, 4);
            Assert.Equal(new[] { "Buy 1 @ 99.75", "Buy 1 @ 99.50", "Sell 1 @ 100.25", "Sell 1 @ 100.50" }, Live());
            // the theoretical bid and ask are the ladder's first levels, the highest bid and the lowest ask
            Program.StrategyManager.SendOrExecute(strategy.UpdateUIOrders);
            Assert.Equal("99.75 100.25", strategy.TheoBid + " " + strategy.TheoAsk);

            // a fill is offset one profit target away
            Fill(Working(Side.Buy, "99.75"));
            WaitFor(() => Live().Contains("Sell 1 @ 100.00"), "the offset");
            AcknowledgeAll();
            // with offset once, the offset's fill puts the level back
            Fill(Working(Side.Sell, "100.00"));
            WaitFor(() => Live().Contains("Buy 1 @ 99.75"), "the level restacked");

            // disabling pulls every order, the restacked one once it is acknowledged
            strategy.Disable("test");
            WaitFor(() => strategy.Status == StrategyStatus.Disabling, "disabling");
            AcknowledgeAll();
            WaitFor(() => _instrument.Orders.Values.Count(x => x.IsPending) == 4, "4 cancels");
            foreach (var order in _instrument.Orders.Values.Where(x => x.IsPending).ToList())
                order.DoDeleted();
            WaitFor(() => strategy.Status == StrategyStatus.Disabled, "the strategy disabled");
            Assert.Empty(Live());
        }

        [Fact]
        public void BookStackerMovesItsLadderWithTheMidpointByHandingOrdersOn()
        {
            var strategy = NewBookStacker("Primary.Bid", false);
            Enable(strategy, 4);
            var buys = new[] { Working(Side.Buy, "99.75"), Working(Side.Buy, "99.50") };
            var sells = new[] { Working(Side.Sell, "100.25"), Working(Side.Sell, "100.50") };

            // a tick up: the order at the new second level stays, the other one is moved to the top
            Quote(100.25, 100.50);
            WaitFor(() => buys[1].IsPending && sells[0].IsPending, "the replaces");
            Assert.False(buys[0].IsPending);
            Assert.False(sells[1].IsPending);
            Assert.Equal(4, _instrument.Orders.Count);
            Assert.Equal(StrategyStatus.Enabled, strategy.Status);
        }

        [Fact]
        public void BookStackerKeepsItsLevelsATickApartWhenItsIntervalComesToNothing()
        {
            var strategy = NewBookStacker("100", false);
            strategy.IntervalFormula = "0";
            Enable(strategy, 4);
            Assert.Equal(new[] { "Buy 1 @ 99.75", "Buy 1 @ 99.50", "Sell 1 @ 100.25", "Sell 1 @ 100.50" }, Live());
        }

        [Fact]
        public void BookStackerHandsOnTheOrderItSwappedAwayToALaterLevel()
        {
            var strategy = NewBookStacker("Primary.Bid", false);
            strategy.OrderCount = 3;
            Enable(strategy, 6);
            var buys = new[] { Working(Side.Buy, "99.75"), Working(Side.Buy, "99.50"), Working(Side.Buy, "99.25") };

            // a tick up: the bids at 99.75 and 99.50 stay, each taking the level below its own, and
            // only the lowest is moved to the top
            Quote(100.25, 100.50);
            WaitFor(() => buys[2].IsPending, "the replace");
            Assert.False(buys[0].IsPending || buys[1].IsPending);
        }

        [Fact]
        public void BookStackerBuiltInItsFormIsEditedAfterTheFormHasClosed()
        {
            var builder = new BookStackerForm();
            var strategy = NewBookStacker("100", false, builder.Strategy);
            // saved: the launcher keeps the strategy from being disposed with the form
            builder.DisposeStrategy = false;
            builder.IntervalFormula = builder.LotSizeFormula = builder.ProfitTargetFormula = "1";
            builder.MidpointFormula = "100";
            Field<NumericUpDown>(builder, "nudOrderQty").Value = 2;
            builder.Show();
            builder.Close();
            WaitFor(() => builder.IsDisposed, "the builder closed");

            var editor = new BookStackerForm(strategy);
            editor.Strategy.OrderCount = 3;
            Program.StrategyManager.SendOrExecute(() => strategy.CopyFrom(editor.Strategy));
            Assert.Equal(3, strategy.OrderCount);
            Assert.Same(_instrument, strategy.Instruments.Primary);
            editor.Dispose();
        }

        private FormulaStrategy NewFormulaStrategy(string price, bool doNotCross)
        {
            var strategy = Program.StrategyManager.Create<FormulaStrategy>();
            strategy.Instruments.Primary = _instrument;
            strategy.Name = "FS";
            strategy.AddOrder(new FormulaOrder(price, "2", Side.Buy, OrderType.Limit, s_account, 10, 0.2, true, strategy.GKParser, doNotCross, true));
            strategy.AddEventOrder(new FormulaEventOrder("Fill.Price + 0.1", "Fill.Qty", false, OrderType.Limit, s_account, _instrument, TimeInForce.GTC, true, strategy.GKParser));
            return strategy;
        }

        [Fact]
        public void FormulaStrategyPricesItsOrderFromItsFormulaAndFiresItsEventOrderOnceOnAFill()
        {
            var strategy = NewFormulaStrategy("Primary.Bid - 0.1", true);
            strategy.Enable();
            // a buy's formula price is rounded down to the tick
            WaitFor(() => Live().Length == 1, "the order");
            Assert.Equal(new[] { "Buy 2 @ 99.75" }, Live());
            var order = _instrument.Orders.Values.Single();

            // acknowledged and filled before the strategy thread sees either
            var gate = new ManualResetEventSlim();
            Program.StrategyManager.BeginInvoke(new Action(gate.Wait), new object[0]);
            order.DoSubmitted();
            Fill(order);
            gate.Set();
            // the event order sells the fill's quantity at its price plus 0.1, rounded up
            WaitFor(() => strategy.Status == StrategyStatus.Disabled, "the strategy disabled");
            Assert.Equal(new[] { "Sell 2 @ 100.00" }, Live());

            // fired while the other side is being pulled, two event orders are alternatives: the
            // one that fills completes the strategy and the other is cancelled
            Working(Side.Sell, "100.00").DoDeleted();
            strategy = NewFormulaStrategy("Primary.Bid - 0.1", true);
            strategy.AddOrder(new FormulaOrder("Primary.Ask + 1", "2", Side.Sell, OrderType.Limit, s_account, 10, 0.2, true, strategy.GKParser, true, true));
            strategy.AddEventOrder(new FormulaEventOrder("Fill.Price + 0.6", "Fill.Qty", false, OrderType.Limit, s_account, _instrument, TimeInForce.GTC, true, strategy.GKParser));
            Enable(strategy, 2);
            Fill(Working(Side.Buy, "99.75"));
            WaitFor(() => Live().Length == 3, "the event orders");
            AcknowledgeAll();
            Fill(Working(Side.Sell, "100.00"));
            WaitFor(() => Working(Side.Sell, "100.50").IsPending, "the other event order cancelled");
        }

        [Fact]
        public void FormulaOrderFollowsTheMarketAndOneThatWouldCrossIsNotPlaced()
        {
            var strategy = NewFormulaStrategy("Primary.Bid - 0.1", true);
            Enable(strategy, 1);
            var order = _instrument.Orders.Values.Single();
            Quote(101, 101.25);
            WaitFor(() => order.IsPending, "the order changed");

            var crossing = NewFormulaStrategy("Primary.Ask", true);
            var statuses = new List<StrategyStatus>();
            crossing.StatusChanged += (sender, e) => statuses.Add(crossing.Status);
            crossing.Enable();
            WaitFor(() => statuses.Count == 2, "the crossing strategy enabling and disabled");
            Assert.Equal("Enabling Disabled", string.Join(" ", statuses));
            Assert.Single(_instrument.Orders);
        }

        private static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        private static object Call(object owner, string name, params object[] args)
        {
            return owner.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, args);
        }

        [Fact]
        public void SpreadDefinedInTheSpreadFormTradesThroughItsLegs()
        {
            var other = _adapter.Open("T" + Guid.NewGuid().ToString("N"), 0.25);
            SpreadBanditTests.SetBook(_instrument, new[] { 100.00, 5 }, new[] { 100.25, 5 });
            SpreadBanditTests.SetBook(other, new[] { 98.00, 5 }, new[] { 98.25, 5 });
            var name = "SP" + Guid.NewGuid().ToString("N");
            using (var form = new SpreadStrategyForm())
            {
                Field<TextBox>(form, "txtName").Text = name;
                Field<TextBox>(form, "txtSyntheticAccount").Text = "S1";
                var hedge = new LegControl(other);
                Call(form, "AddLeg", new LegControl(_instrument));
                Call(form, "AddLeg", hedge);
                Field<CheckBox>(hedge, "chkActiveQuoting").Checked = false;
                Field<NumericUpDown>(hedge, "nudOrderMultiplier").Value = -1;
                Field<NumericUpDown>(hedge, "nudPriceMultiplier").Value = -1;
                Field<CheckBox>(form, "chkAutoDecimals").Checked = false;
                Field<NumericUpDown>(form, "nudDisplayDecimals").Value = 3;
                Assert.True((bool)Call(form, "CreateInstrument"));
            }
            var spread = Program.Instruments.Consume(x => x.OfType<SpreadInstrument>().Single(s => s.Identifier[0].Text == name));
            Assert.Same(Program.GetSpreadBanditCore(false), Program.GetSpreadBanditCore(true));
            Assert.Same(_instrument, spread.Legs[0].Instrument);
            Assert.Equal(3u, spread.NativeDecimals);
            Assert.Equal(BRINENOR.SpreadBandit.PriceDisplayMode.Decimal, spread.PriceDisplayMode);
            Assert.Equal("1.750", spread.MergedBid.String);

            // an edit refused for want of an active quoting leg, its message answered, leaves the
            // spread in place
            using (var editor = (SpreadStrategyForm)Activator.CreateInstance(typeof(SpreadStrategyForm), BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { spread }, null))
            using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                Field<CheckBox>(Field<FlowLayoutPanel>(editor, "flpLegs").Controls.OfType<LegControl>().First(), "chkActiveQuoting").Checked = false;
                timer.Tick += (sender, e) =>
                {
                    var message = Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(x => x.Visible && x.GetType().Name == "MessageBoxForm");
                    if (message != null) message.DialogResult = DialogResult.OK;
                };
                timer.Start();
                Assert.False((bool)Call(editor, "CreateInstrument"));
            }
            Assert.Contains(spread, Program.Instruments.GetSnapshot());

            // a spread bid quotes the active leg against the other leg's bid
            var order = new Order(spread, new Account("S1"), Side.Buy, OrderType.Limit, 1, OrderSource.Manual, null, spread.GetPrice("1.500"));
            Assert.True(spread.NewOrder(order));
            Assert.Equal(new[] { "Buy 1 @ 99.50" }, Live());
            Assert.Empty(Live(other));
            spread.Dispose();
        }

        /// <summary>A strategy window made on the program's main thread.</summary>
        private static StrategyListForm NewStrategyWindow()
        {
            var main = new Control();
            main.CreateControl();
            typeof(Program).GetProperty("MainThread").SetValue(null, main);
            var window = new StrategyListForm();
            window.Show();
            return window;
        }

        [Fact]
        public void StrategyWindowClonesReordersTogglesAndReEnablesItsStrategies()
        {
            var window = NewStrategyWindow();
            var first = NewBookStacker("100", false);
            window.AddStrategy(first);
            Program.StrategyManager.Clone(first, window);
            WaitFor(() => window.StrategyItemMap.Count == 2, "the clone in the window");
            var clone = window.StrategyItemMap.Keys.Single(x => x != first);
            Assert.Equal("*BS", clone.Name);

            // the clone is dragged above the original
            int top = 0;
            Assert.True(window.MoveStrategy(window.StrategyItemMap[clone], ref top));
            Assert.Equal(new[] { clone, first }, ((StrategyListForm.WItem)window.ToWorkspace()).Strategies);

            // its status box enables the original; the clone is enabled too
            var cell = window.DataGridView.Rows[1].Cells.OfType<StatusCheckBoxCell>().Single();
            Call(cell, "OnContentClick", new DataGridViewCellEventArgs(cell.ColumnIndex, 1));
            WaitFor(() => Live().Length == 4, "the ladder");
            AcknowledgeAll();
            WaitFor(() => first.Status == StrategyStatus.Enabled, "the original enabled");
            Enable(clone, 8);

            // disable all, the window's thread running what is posted to it as each disable is
            // logged, then re-enable the strategies it disabled
            var logManager = Core.LogManager;
            var hook = new LineHook(line => { if (line.Contains("Disable invoked")) window.Invoke(new Action(() => { })); });
            Core.LogManager = new Log4NetLogManager();
            log4net.Config.BasicConfigurator.Configure(hook);
            try
            {
                Call(window, "disableAllToolStripMenuItem_Click", null, EventArgs.Empty);
                WaitFor(() => _instrument.Orders.Values.Count(x => x.IsPending) == 8, "8 cancels");
            }
            finally
            {
                Core.LogManager = logManager;
                ((log4net.Repository.Hierarchy.Hierarchy)log4net.LogManager.GetRepository()).Root.RemoveAppender(hook);
            }
            foreach (var order in _instrument.Orders.Values.Where(x => x.IsPending).ToList())
                order.DoDeleted();
            WaitFor(() => first.Status == StrategyStatus.Disabled && clone.Status == StrategyStatus.Disabled, "both disabled");
            Call(window, "disableAllToolStripMenuItem_Click", null, EventArgs.Empty);
            WaitFor(() => Live().Length == 8, "both ladders again");
            window.Dispose();
        }

        /// <summary>Hands each logged line to an action, on the thread that logs it.</summary>
        private sealed class LineHook : log4net.Appender.AppenderSkeleton
        {
            private readonly Action<string> _line;
            public LineHook(Action<string> line) { _line = line; }
            protected override void Append(log4net.Core.LoggingEvent loggingEvent) { _line(loggingEvent.RenderedMessage); }
        }

        [Fact]
        public void StrategyWindowDeletesTwoSelectedStrategiesAndShowsOneMadeAfter()
        {
            var window = NewStrategyWindow();
            window.AddStrategy(NewBookStacker("100", false));
            window.AddStrategy(NewBookStacker("100", false));
            WaitFor(() => window.DataGridView.Rows.Count == 2, "the strategies' rows");
            window.DataGridView.CurrentCell = window.DataGridView.Rows[1].Cells[1];
            window.DataGridView.Rows[0].Selected = true;

            // Delete Strategy, its question answered Yes
            using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timer.Tick += (sender, e) =>
                {
                    var question = Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(x => x.Visible && x.GetType().Name == "MessageBoxForm");
                    if (question != null) question.DialogResult = DialogResult.Yes;
                };
                timer.Start();
                Call(window, "deleteStrategyToolStripMenuItem_Click", null, EventArgs.Empty);
            }
            Assert.Equal(0, window.DataGridView.Rows.Count);
            window.AddStrategy(NewBookStacker("100", false));
            WaitFor(() => window.DataGridView.Rows.Count == 1, "the new strategy's row");
            window.Dispose();
        }
    }
}
