using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Forms;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// Part 005's order screens as the program joins them, on a core of their own logged in to the
    /// account stand-in: the order entry panel and the order book trading through the XTAPI adapter
    /// and its gateway stand-in, the P&amp;L panel's rules, and the Position Manager.
    /// </summary>
    [Collection("Core")]
    public class OrderScreenTests : IClassFixture<UserSessionTests.AccountService>, IDisposable
    {
        private readonly IDisposable _core;
        private AdapterInfo _xtapi;

        public OrderScreenTests(UserSessionTests.AccountService service)
        {
            // The core tests leave the core running; these tests start it with their own session.
            Core.Stop();
            _core = Core.Start(service.LogIn("trader"), new BRINENOR.GK3.Log4NetLogManager());
        }

        public void Dispose()
        {
            if (_xtapi != null)
            {
                foreach (var order in Core.OrderSet.Orders.Consume(view => view.ToList()).Where(x => x.Status.IsWorking()))
                    order.Cancel();
                _xtapi.Disconnect();
            }
            _core.Dispose();
        }

        private static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);
        }

        /// <summary>Runs the window loop, where the screens take their posted changes, until the condition holds.</summary>
        private static void Pump(Func<bool> condition, string what)
        {
            for (var end = DateTime.Now.AddSeconds(10); !condition(); Thread.Sleep(20))
            {
                Application.DoEvents();
                if (DateTime.Now > end)
                    throw new TimeoutException("Waited in vain for " + what);
            }
        }

        /// <summary>Answers each message box that shows while the action runs, and returns their texts.</summary>
        private static List<string> AnswerMessageBoxes(DialogResult answer, Action action)
        {
            var texts = new List<string>();
            using (var timer = new System.Windows.Forms.Timer { Interval = 100 })
            {
                timer.Tick += (sender, e) =>
                {
                    foreach (var box in Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(x => x.GetType().Name == "MessageBoxForm").ToList())
                    {
                        texts.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                        box.DialogResult = answer;
                    }
                };
                timer.Start();
                action();
            }
            return texts;
        }

        private IInstrument OpenXTAPI(string contract)
        {
            _xtapi = Core.AdapterManager.Adapters["XTAPI"];
            _xtapi.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value = false;
            Assert.True(_xtapi.Connect());
            var instrument = _xtapi.OpenInstrument(new InstrumentIdentifier("XTAPI", new[]
            {
                new InstrumentIdentifier.Facet("CME"), new InstrumentIdentifier.Facet("FUTURE", "Future"),
                new InstrumentIdentifier.Facet(contract.Split(' ')[0]), new InstrumentIdentifier.Facet(contract)
            }));
            // The instrument stays open in the core across connections: its adapter instrument of this connection must be found.
            Pump(() => XTAPIAdapterTests.Found(((Instrument)instrument).AdapterInstrument) && instrument.DirectBid.IsValid && _xtapi.Accounts != null, "prices and accounts");
            return instrument;
        }

        [Fact]
        public void OrderEntryPlacesEachKindOfOrderAndRefusesBadEntries()
        {
            var instrument = OpenXTAPI("ES Dec30");
            using (var form = new System.Windows.Forms.Form())
            {
                var entry = new OrderEntry { Dock = DockStyle.Fill };
                form.Controls.Add(entry);
                form.Show();
                entry.SelectedInstrument = instrument;
                entry.SelectedAccount = new Account("HOUSE");
                Button buy = Field<Button>(entry, "btnBuy"), sell = Field<Button>(entry, "btnSell");
                var price = Field<TextBox>(entry, "txtPrice");
                var far = instrument.GetPrice(instrument.DirectBid, -40);

                price.Text = far.String;
                entry.Quantity = 0;
                Assert.False(buy.Enabled || sell.Enabled);
                entry.Quantity = 2;
                price.Text = "no price";
                Assert.False(buy.Enabled || sell.Enabled);
                price.Text = far.String;
                Assert.True(buy.Enabled && sell.Enabled);

                // a limit order carries the price as its limit, a stop order as its stop, a stop-limit as both, a market order none
                foreach (var kind in new[]
                {
                    Tuple.Create(OrderType.Limit, buy, TimeInForce.GTC, true, false), Tuple.Create(OrderType.Stop, sell, TimeInForce.GTD, false, true),
                    Tuple.Create(OrderType.StopLimit, sell, TimeInForce.GTC, true, true), Tuple.Create(OrderType.Market, sell, TimeInForce.GTC, false, false)
                })
                {
                    Field<ComboBox>(entry, "cmbOrderType").SelectedItem = kind.Item1;
                    Field<ComboBox>(entry, "cmbTIF").SelectedItem = kind.Item3;
                    var before = instrument.Orders.Values.ToList();
                    kind.Item2.PerformClick();
                    var order = instrument.Orders.Values.Except(before).Single();
                    Assert.Equal(kind.Item1, order.Type);
                    Assert.Equal(kind.Item2 == buy ? Side.Buy : Side.Sell, order.Side);
                    Assert.Equal(kind.Item3, order.TimeInForce);
                    Assert.Equal(2u, order.BaseQuantity);
                    Assert.Equal("HOUSE", order.Account.Identifier);
                    Assert.Equal(kind.Item4, order.LimitPrice.IsValid && order.LimitPrice.Decimal == far.Decimal);
                    Assert.Equal(kind.Item5, order.StopPrice.IsValid && order.StopPrice.Decimal == far.Decimal);
                }

                // the gateway takes no day orders, so the adapter refuses the order and none is kept
                Field<ComboBox>(entry, "cmbTIF").SelectedItem = TimeInForce.Day;
                var count = instrument.Orders.Count;
                buy.PerformClick();
                Assert.Equal(count, instrument.Orders.Count);
            }
        }

        [Fact]
        public void OrderBookShowsLiveStatusAndChangesCancelsAndFillsOrders()
        {
            var instrument = OpenXTAPI("NQ Dec30");
            using (var book = new OrderListForm())
            {
                book.Show();
                var grid = Field<DataGridView>(book, "dataGridView");
                var modifier = Field<OrderModifierControl>(book, "orderModifierControl");
                var account = new Account("SIM");
                var far = instrument.GetPrice(instrument.DirectBid, -40);
                var working = new Order(instrument, account, Side.Buy, OrderType.Limit, 1, OrderSource.Manual, null, far);
                var crossing = new Order(instrument, account, Side.Buy, OrderType.Limit, 2, OrderSource.Manual, null, instrument.GetPrice(instrument.DirectAsk, 10));
                var offTheTick = new Order(instrument, account, Side.Sell, OrderType.Limit, 1, OrderSource.Manual, null, Price.Create(instrument, "20000.10", 20000.10));
                Assert.True(instrument.NewOrder(working) && instrument.NewOrder(crossing) && instrument.NewOrder(offTheTick));

                Func<Order, OrderListFormItem> row = order => book.OrderItemMap.ContainsKey(order) ? book.OrderItemMap[order] : null;
                Pump(() => grid.Rows.Count == 3 && row(working).Status == OrderStatus.Working && row(crossing).Status == OrderStatus.Filled
                    && row(offTheTick).Status == OrderStatus.Rejected, "the gateway's statuses in the book");

                // the modifier takes the selected order and changes it
                grid.ClearSelection();
                grid.Rows.Cast<DataGridViewRow>().Single(x => x.DataBoundItem == row(working)).Selected = true;
                var farther = instrument.GetPrice(far, -4);
                Field<TextBox>(modifier, "txtQty").Text = "3";
                Field<TextBox>(modifier, "txtPrice").Text = farther.String;
                Field<Button>(modifier, "btnChange").PerformClick();
                Pump(() => row(working).OrderQuantity == 3 && row(working).LimitPrice.Decimal == farther.Decimal, "the change in the book");

                // a double click opens the depth ladder of the order's instrument
                book.GetType().GetMethod("dataGridView_CellDoubleClick", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(book, new object[] { grid, new DataGridViewCellEventArgs(0, grid.SelectedRows[0].Index) });
                var ladder = Application.OpenForms.OfType<InstrumentDepthForm>().Single();
                Assert.Same(instrument, ladder.Instrument);
                ladder.Close();

                Field<Button>(modifier, "btnDelete").PerformClick();
                Pump(() => row(working).Status == OrderStatus.Cancelled, "the cancel in the book");

                // cancel all, once confirmed
                var another = new Order(instrument, account, Side.Sell, OrderType.Limit, 1, OrderSource.Manual, null, instrument.GetPrice(instrument.DirectAsk, 40));
                Assert.True(instrument.NewOrder(another));
                Pump(() => row(another) != null && row(another).Status == OrderStatus.Working, "the new order working");
                var asked = AnswerMessageBoxes(DialogResult.Yes, () => Field<Button>(modifier, "btnDeleteAll").PerformClick());
                Assert.Equal(new[] { "Are you sure you want to cancel ALL orders?" }, asked);
                Pump(() => row(another).Status == OrderStatus.Cancelled, "all cancelled");

                // a column filter, as its menu makes it for a quantity column, keeps the orders in its range
                var orders = Field<BRINENOR.GK3.SuperBindingList<OrderListFormItem>>(book, "_underlyingSource");
                orders.AddFilter("OrderQuantity", new BRINENOR.GK3.Controls.Filtering.InclusiveRangeFilterCriterion<decimal>(2, 3));
                orders.ApplyFilter();
                Assert.Equal(new[] { crossing, working }, grid.Rows.Cast<DataGridViewRow>().Select(x => ((OrderListFormItem)x.DataBoundItem).Order).OrderBy(x => x.BaseQuantity));
                orders.RemoveFilter("OrderQuantity");

                // a date filter shows again in its column's menu, and applying the menu keeps it
                var today = new BRINENOR.GK3.Controls.Filtering.InclusiveRangeFilterCriterion<DateTime>(DateTime.Today, DateTime.Today.AddDays(1));
                orders.AddFilter("ChangeTime", today);
                var needed = new DataGridViewCellContextMenuStripNeededEventArgs(grid.Columns.Cast<DataGridViewColumn>().Single(x => x.DataPropertyName == "ChangeTime").Index, -1);
                book.GetType().GetMethod("dataGridView_CellContextMenuStripNeeded", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(book, new object[] { grid, needed });
                // its calendar drops down and closes up again
                var picker = needed.ContextMenuStrip.Items.OfType<BRINENOR.GK3.Controls.Filtering.ToolStripDateTimeRange>().First().Control.Controls.OfType<DateTimePicker>().First();
                foreach (string raise in new[] { "OnDropDown", "OnCloseUp" })
                    typeof(DateTimePicker).GetMethod(raise, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(picker, new object[] { EventArgs.Empty });
                needed.ContextMenuStrip.Items.OfType<ToolStripMenuItem>().Single(x => x.Text == "Apply Filter Criteria").PerformClick();
                Assert.Equal(today, orders.GetFilterCriteria("ChangeTime").First());
                orders.RemoveFilter("ChangeTime");
                orders.ApplyFilter();

                // the fill panel lists the fill and the P&L panel makes it a position
                Field<ToolStripMenuItem>(book, "showFillBookToolStripMenuItem").Checked = true;
                Field<ToolStripMenuItem>(book, "showPNLPanelToolStripMenuItem").Checked = true;
                var fills = Field<FillPanel>(book, "fillPanel").Underlying;
                Pump(() => fills.Sum(x => (int)x.FillQty) == 2, "the fill in the fill panel");
                Assert.All(fills, x => Assert.Same(crossing, x.Order));
                var pnl = Field<PNLPanel>(book, "pnlPNL").Underlying.Single();
                Assert.Equal(2, pnl.Position);
                Assert.Equal("SIM", pnl.Account.Identifier);
                book.Close();
            }
        }

        private static bool s_logConfigured;

        /// <summary>The program's log configuration: its audit trail appender, at INFO.</summary>
        private static void ConfigureAuditTrailLog()
        {
            if (!s_logConfigured)
                log4net.Config.BasicConfigurator.Configure(new BRINENOR.GK3.Impl.AsyncForwardingAppender { Name = "AuditTrail", Threshold = log4net.Core.Level.Info });
            s_logConfigured = true;
        }

        [Fact]
        public void AuditTrailShowsTheOrderRequests()
        {
            var instrument = OpenXTAPI("ES Dec30");
            ConfigureAuditTrailLog();
            using (var form = new System.Windows.Forms.Form())
            {
                var trail = new AuditTrail { Dock = DockStyle.Fill };
                form.Controls.Add(trail);
                form.Show();
                trail.AttachToLogger();
                var order = new Order(instrument, new Account("SIM"), Side.Sell, OrderType.Limit, 1, OrderSource.Manual, null, instrument.GetPrice(instrument.DirectAsk, 40));
                Assert.True(instrument.NewOrder(order));
                Assert.True(order.Cancel());

                var grid = Field<DataGridView>(trail, "dataGridView");
                Func<string[]> messages = () => grid.Rows.Cast<DataGridViewRow>().Select(x => (string)x.Cells[2].Value)
                    .Where(x => x.Contains("(" + order.NativeOrderID + ")")).ToArray();
                Pump(() => messages().Length == 2, "the requests in the audit trail");
                Assert.StartsWith("XTAPI: NewOrder request invoked for order", messages()[0]);
                Assert.StartsWith("XTAPI: Cancel request invoked for order", messages()[1]);
            }
        }

        [Fact]
        public void ClosingTheProgramWarnsWhileOrdersWork()
        {
            var instrument = OpenXTAPI("ES Dec30");
            ConfigureAuditTrailLog();
            using (var launcher = new MainForm())
            {
                launcher.Show();
                var order = new Order(instrument, new Account("SIM"), Side.Sell, OrderType.Limit, 1, OrderSource.Manual, null, instrument.GetPrice(instrument.DirectAsk, 40));
                Assert.True(instrument.NewOrder(order));
                Pump(() => order.Status == OrderStatus.Working, "the order working");

                var asked = AnswerMessageBoxes(DialogResult.No, launcher.Close);
                Assert.Equal(new[] { "You have working orders. Are you sure you want to quit the Gatekeeper?" }, asked);
                Assert.True(launcher.Visible);

                Assert.True(order.Cancel());
                Pump(() => order.Status == OrderStatus.Cancelled, "the order cancelled");
                Assert.Empty(AnswerMessageBoxes(DialogResult.No, launcher.Close));
                Assert.False(launcher.Visible);
            }
        }

        private static SavedPositionFill Fill(IInstrument instrument, string account, string key, int minute, Side side, uint quantity, double price)
        {
            return new SavedPositionFill("N" + key, key, new DateTime(2030, 1, 2, 10, minute, 0), instrument.Identifier, new Account(account), side, quantity, price, null, "TEST");
        }

        [Fact]
        public void ProfitAndLossMatchesFillsFirstOrLastInAndMarksAtTheSettleOrTheBidAndAsk()
        {
            using (var adapter = new CoreTestAdapter())
            using (var panel = new PNLPanel())
            {
                var instrument = adapter.Open("ES", 0.25);
                var prices = (CoreTestAdapter.TestInstrument)instrument.AdapterInstrument;
                prices.Writer.Settle = instrument.GetPrice("103");
                prices.Quote(104, 106);
                // a fill that is read twice counts once
                panel.Initialize(new[]
                {
                    Fill(instrument, "A", "F1", 1, Side.Buy, 10, 100), Fill(instrument, "A", "F2", 2, Side.Buy, 10, 102),
                    Fill(instrument, "A", "F2", 2, Side.Buy, 10, 102), Fill(instrument, "A", "F3", 3, Side.Sell, 10, 105),
                    Fill(instrument, "B", "F4", 4, Side.Sell, 5, 101)
                });
                Func<string, PNLDataItem> row = account => panel.Underlying.Single(x => x.Account.Identifier == account);

                // last in, first out: the sale closes the buy at 102, the buy at 100 stays open at the settle
                Assert.Equal(new object[] { 10L, 20u, 10u, 101.0, 105.0, 30.0, 30.0, 60.0 },
                    new object[] { row("A").Position, row("A").Bought, row("A").Sold, row("A").AverageBuy, row("A").AverageSell, row("A").Realized, row("A").Open, row("A").Total });
                Assert.Equal(-10.0, row("B").Open);

                panel.FIFO = true;
                Assert.Equal(new double?[] { 50, 10, 103 }, new[] { row("A").Realized, row("A").Open, row("A").Mark });

                // a long position is worth the bid, a short one the ask
                panel.BidAsk = true;
                Assert.Equal(new double?[] { 104, 20 }, new[] { row("A").Mark, row("A").Open });
                Assert.Equal(new double?[] { 106, -25 }, new[] { row("B").Mark, row("B").Open });

                // a column filter follows the figures as they change
                panel.Underlying.AddFilter("Open", new BRINENOR.GK3.Controls.Filtering.InclusiveRangeFilterCriterion<decimal>(0, 15));
                panel.Underlying.ApplyFilter();
                Assert.Empty(panel.Underlying);
                panel.BidAsk = false;
                Assert.Equal(new[] { "A" }, panel.Underlying.Select(x => x.Account.Identifier));
            }
        }

        [Fact]
        public void PositionManagerSavesListsLoadsAndDeletesTheSessionFills()
        {
            using (var adapter = new CoreTestAdapter())
            using (var form = new PositionManagerForm())
            {
                var instrument = adapter.Open("CL", 0.01);
                var order = new Order(instrument, new Account("A1"), Side.Sell, OrderType.Limit, 5, OrderSource.Manual, null, instrument.GetPrice("50"));
                Assert.True(instrument.NewOrder(order));
                order.DoSubmitted();
                order.ProcessFill(new FillData(order, "F1", DateTime.Now, 2, order.LimitPrice), 3);
                order.ProcessFill(new FillData(order, "F2", DateTime.Now, 3, order.LimitPrice), 0);
                form.Show();
                var positions = Field<ListBox>(form, "lstPositions");

                var asked = AnswerMessageBoxes(DialogResult.OK, () =>
                {
                    Field<TextBox>(form, "txtName").Text = "session";
                    Field<Button>(form, "btnSave").PerformClick();
                    Assert.Equal(new[] { "session" }, positions.Items.Cast<SavedPositionDataItem>().Select(x => x.Name));

                    positions.SelectedIndex = 0;
                    Assert.Equal(2, Field<ListView>(form, "lvFills").Items.Count);
                    var pnl = Field<PNLPanel>(form, "pnlPNL").Underlying.Single();
                    Assert.Equal(new object[] { -5L, 50.0 }, new object[] { pnl.Position, pnl.AverageSell });

                    Field<Button>(form, "btnDelete").PerformClick();
                    Assert.Empty(positions.Items);
                });
                Assert.Empty(asked);
            }
        }
    }
}
