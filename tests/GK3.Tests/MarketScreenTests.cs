using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using BrightIdeasSoftware;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Forms;
using BRINENOR.GK3.InstrumentExplorer;
using Xunit;
using Form = System.Windows.Forms.Form;

namespace GK3.Tests
{
    /// <summary>
    /// The market screens of part 005 as the user works them, with the core started and the XTAPI
    /// adapter launched on its gateway stand-in: each screen is made, shown under Xvfb and driven
    /// through its own controls and handlers.
    /// </summary>
    [Collection("Core")]
    public class MarketScreenTests : IDisposable
    {
        private readonly AdapterInfo _adapter;

        /// <summary>What the windows threw, which the program would log (Program.Main).</summary>
        private static readonly System.Collections.Generic.List<Exception> s_thrown = new System.Collections.Generic.List<Exception>();

        static MarketScreenTests()
        {
            Application.ThreadException += (sender, e) => s_thrown.Add(e.Exception);
        }

        public MarketScreenTests()
        {
            CoreTestAdapter.StartCore();
            _adapter = Core.AdapterManager.Adapters["XTAPI"];
            _adapter.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value = false;
            Assert.True(_adapter.Connect());
            Until(() => _adapter.Runtime != null && _adapter.Runtime.Adapter != null, "the launched adapter");
        }

        public void Dispose()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                form.Close();
            _adapter.Disconnect();
            var thrown = s_thrown.ToList();
            s_thrown.Clear();
            Assert.Empty(thrown.Select(x => x.ToString()));
        }

        private static InstrumentIdentifier Contract(string productType, string contract, string product = "ES")
        {
            return new InstrumentIdentifier("XTAPI", new[]
            {
                new InstrumentIdentifier.Facet("CME"), new InstrumentIdentifier.Facet(productType, productType[0] + productType.Substring(1).ToLower()),
                new InstrumentIdentifier.Facet(product), new InstrumentIdentifier.Facet(contract)
            });
        }

        /// <summary>Lets the windows work (their posted updates, timers and paints) until the condition holds.</summary>
        private static void Until(Func<bool> condition, string what)
        {
            for (var end = DateTime.Now.AddSeconds(15); !condition(); Thread.Sleep(20))
            {
                Application.DoEvents();
                if (DateTime.Now > end)
                    throw new TimeoutException("Waited in vain for " + what);
            }
        }

        private static T Field<T>(object owner, string name)
        {
            for (Type type = owner.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
                if (field != null) return (T)field.GetValue(owner);
            }
            throw new MissingFieldException(owner.GetType().Name, name);
        }

        /// <summary>A mouse button let go over a control, as the windowing system hands it on.</summary>
        private static void Click(Control control, MouseButtons button, int x, int y, string handler = "OnMouseUp")
        {
            typeof(Control).GetMethod(handler, BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(control, new object[] { new MouseEventArgs(button, 1, x, y, 0) });
        }

        /// <summary>The future and its call with prices, the call priced off the future.</summary>
        private Tuple<IInstrument, IInstrumentGreek> FutureAndCall()
        {
            IInstrument future = _adapter.OpenInstrument(Contract("FUTURE", "ES Dec30"));
            var call = (IInstrumentGreek)_adapter.OpenInstrument(Contract("OPTION", "ES Dec30 C5000"));
            // Both stay open in the core across connections: their adapter instruments of this connection must be found.
            Until(() => XTAPIAdapterTests.Found(((Instrument)future).AdapterInstrument) && XTAPIAdapterTests.Found(((Instrument)call).AdapterInstrument)
                && future.DirectBid.IsValid && call.DirectBid.IsValid && call.Underlying == future && _adapter.Accounts != null, "prices");
            return Tuple.Create(future, call);
        }

        /// <summary>A row clicked: it alone is selected and current.</summary>
        private static void Choose(DataGridViewRow row)
        {
            row.DataGridView.ClearSelection();
            row.DataGridView.CurrentCell = row.Cells[0];
            row.Selected = true;
        }

        private static DataGridViewRow Row(DataGridView grid, IInstrument instrument)
        {
            return grid.Rows.Cast<DataGridViewRow>().FirstOrDefault(row => (row.DataBoundItem as InstrumentListFormItem)?.Instrument == instrument);
        }

        private static string Cell(DataGridView grid, IInstrument instrument, string property)
        {
            DataGridViewRow row = Row(grid, instrument);
            DataGridViewColumn column = grid.Columns.Cast<DataGridViewColumn>().Single(x => x.DataPropertyName == property);
            return row == null ? null : Convert.ToString(row.Cells[column.Index].FormattedValue);
        }

        [Fact]
        public void InstrumentExplorerBrowsesTheAdapterByFacetsAndAddsTheChosenContractToTheMarket()
        {
            var identifier = Contract("FUTURE", "NQ Dec30", "NQ");
            using (var form = new InstrumentExplorerForm())
            {
                form.Show();
                var adapters = Field<ComboBox>(form, "cmbAdapter");
                Until(() => adapters.Items.Count > 0, "the launched adapters");
                adapters.SelectedItem = adapters.Items.Cast<AdapterInfo>().Single(x => x.Name == "XTAPI");
                var tabs = Field<TabControl>(Field<InstrumentExplorerControl>(form, "instrumentExplorer"), "tcFacets");
                Until(() => tabs.TabCount > 0, "the first facet");
                string[] path = { "CME", "Future", "NQ", "NQ Dec30" };
                for (int level = 0; level < path.Length; level++)
                {
                    string item = path[level];
                    var list = Field<FastDataListView>(tabs.TabPages[level].Controls.OfType<InstrumentFacetPicker>().Single(), "dlvItems");
                    Until(() => list.Items.Cast<OLVListItem>().Any(x => x.Text == item), item + " among the " + tabs.TabPages[level].Text);
                    list.SelectedObjects = list.Objects.Cast<InstrumentIdentifier.Facet>().Where(x => x.Text == item).ToList();
                    Until(() => tabs.TabCount > level + 1 && tabs.TabPages[level].Text.EndsWith(": " + item) || Field<Button>(form, "btnAdd").Enabled, "the choice of " + item);
                }
                Assert.Equal(new[] { "Exchange: CME", "Product Type: Future", "Product: NQ", "Contracts" }, tabs.TabPages.Cast<TabPage>().Select(x => x.Text));

                Field<Button>(form, "btnAdd").PerformClick();
                Assert.Equal("NQ Dec30", Field<ObjectListView>(form, "olvSelected").Objects.Cast<object>().Select(x => (string)x.GetType().GetProperty("Details").GetValue(x)).Single());
                Field<Button>(form, "btnSubscribe").PerformClick();
            }
            IInstrument instrument = null;
            Until(() => (instrument = Program.Instruments.Consume(view => view.Cast<IInstrument>().FirstOrDefault(x => x.Identifier == identifier))) != null
                && instrument.DirectBid.IsValid, "NQ Dec30 in the market with prices");
            Assert.Equal(InstrumentType.Future, instrument.Type);
        }

        [Fact]
        public void MarketWindowShowsLivePricesAndTheOptionsGreeks()
        {
            var instruments = FutureAndCall();
            using (var form = new InstrumentListForm())
            {
                form.Show();
                var grid = Field<DataGridView>(form, "dgvInstruments");
                Until(() => Row(grid, instruments.Item1) != null && Row(grid, instruments.Item2) != null, "both rows");
                string bid = Cell(grid, instruments.Item1, "Bid");
                Assert.Matches(@"^\d+\.\d\d$", bid);
                Until(() => Cell(grid, instruments.Item1, "Bid") != bid, "the bid to move");
                Assert.Equal("Call", Cell(grid, instruments.Item2, "CallPut"));
                Assert.Equal("5000", Cell(grid, instruments.Item2, "Strike"));

                // one click on Show Greeks shows the greek columns, worked out on the grid's timer
                Field<CheckBox>(Field<OrderEntry>(form, "orderEntry1"), "chkGreeks").Checked = true;
                Assert.True(form.ShowGreeks);
                Until(() => !string.IsNullOrEmpty(Cell(grid, instruments.Item2, "Delta")), "the call's delta");
                double delta = double.Parse(Cell(grid, instruments.Item2, "Delta"));
                Assert.InRange(delta, 0.3, 0.7);
                Assert.Equal("", Cell(grid, instruments.Item1, "Delta"));

                // the price format switch binds the price columns to their decimal values
                Field<RadioButton>(Field<OrderEntry>(form, "orderEntry1"), "rbtnDecimal").Checked = true;
                Assert.Contains(grid.Columns.Cast<DataGridViewColumn>(), x => x.DataPropertyName == "BidDecimal");

                // the order panel's rate box shows the option's rate and reads it back the same under a comma culture
                var culture = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
                try
                {
                    ((IInstrumentGreek)instruments.Item2).Rate = 0.05;
                    Choose(Row(grid, instruments.Item2));
                    Assert.Equal(0.05, Field<OrderEntry>(form, "orderEntry1").Rate);
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = culture;
                }
            }
        }

        [Fact]
        public void MarketWindowOrderPanelSendsTheOrderAndTheRowShowsItWorking()
        {
            IInstrument future = FutureAndCall().Item1;
            using (var form = new InstrumentListForm())
            {
                form.Show();
                var grid = Field<DataGridView>(form, "dgvInstruments");
                Until(() => Row(grid, future) != null, "the future's row");
                Choose(Row(grid, future));
                var entry = Field<OrderEntry>(form, "orderEntry1");
                Assert.Same(future, entry.SelectedInstrument);
                entry.Quantity = 2;
                Price price = future.GetPrice(future.DirectBid, -20);
                Field<TextBox>(entry, "txtPrice").Text = price.String;
                Field<Button>(entry, "btnBuy").PerformClick();

                Until(() => Cell(grid, future, "WorkingBidQuantity") == "2", "the working bid quantity");
                Order order = future.Orders.Values.Single(x => x.SimpleStatus == SimpleOrderStatus.Working && x.LimitPrice == price);
                Assert.Equal(Side.Buy, order.Side);
                order.Cancel();
                Until(() => Cell(grid, future, "WorkingBidQuantity") == "0", "the cancel");

                // with no instrument, there is nothing to buy
                entry.SelectedInstrument = null;
                Assert.False(Field<Button>(entry, "btnBuy").Enabled);
            }
        }

        [Fact]
        public void MarketWindowUnsubscribesTheRowAndTakesLargeText()
        {
            var call = FutureAndCall().Item2;
            using (var form = new InstrumentListForm())
            {
                form.Show();
                var grid = Field<DataGridView>(form, "dgvInstruments");
                Until(() => Row(grid, call) != null, "the call's row");
                int rows = grid.Rows.Count;

                Field<ToolStripMenuItem>(form, "largeTextToolStripMenuItem").Checked = true;
                Assert.True(grid.DefaultCellStyle.Font.Size > 12);
                Assert.True(grid.Rows.Cast<DataGridViewRow>().All(x => x.Height >= grid.DefaultCellStyle.Font.Height));

                Choose(Row(grid, call));
                Assert.Equal(new[] { Row(grid, call) }, grid.SelectedRows.Cast<DataGridViewRow>());
                Field<ToolStripMenuItem>(form, "unsubscribeToolStripMenuItem").PerformClick();
                Until(() => Row(grid, call) == null, "the call's row to go");
                Assert.Equal(rows - 1, grid.Rows.Count);
                Assert.All(grid.Rows.Cast<DataGridViewRow>(), x => Assert.NotNull(x.DataBoundItem));
                Assert.False(Program.Instruments.Consume(view => view.Contains(call)));
            }
        }

        [Fact]
        public void MarketWindowColumnMenuFiltersTheRowsByType()
        {
            var instruments = FutureAndCall();
            using (var form = new InstrumentListForm())
            {
                form.Show();
                var grid = Field<DataGridView>(form, "dgvInstruments");
                Until(() => Row(grid, instruments.Item1) != null && Row(grid, instruments.Item2) != null, "both rows");

                // a right click on the Type header opens its filter menu
                Rectangle header = grid.GetCellDisplayRectangle(grid.Columns.Cast<DataGridViewColumn>().Single(x => x.DataPropertyName == "Type").Index, -1, false);
                Click(grid, MouseButtons.Right, header.X + 5, header.Y + 5);
                ContextMenuStrip menu = Field<ContextMenuStrip>(Field<object>(form, "_filterContextMenu"), "contextMenuStrip");
                Assert.True(menu.Visible);
                var choice = menu.Items.OfType<ToolStripFilterComboBox>().First();
                choice.ComboBox.SelectedItem = InstrumentType.Option;
                typeof(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(choice.ComboBox, new object[] { EventArgs.Empty });
                Assert.Equal(InstrumentType.Option, choice.SelectedItem);
                menu.Items.OfType<ToolStripMenuItem>().Single(x => x.Text == "Apply Filter Criteria").PerformClick();

                Until(() => Row(grid, instruments.Item1) == null, "the future filtered out");
                Assert.NotNull(Row(grid, instruments.Item2));
                Assert.EndsWith(FilterColumn.Symbol.ToString(), grid.Columns.Cast<DataGridViewColumn>().Single(x => x.DataPropertyName == "Type").HeaderText);

                // finalizing a filter item leaves its box alone, as on .NET
                typeof(ToolStripItem).GetMethod("Dispose", BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(bool) }, null).Invoke(choice, new object[] { false });
                Assert.False(choice.ComboBox.IsDisposed);
            }
        }

        [Fact]
        public void MarketWindowFormulaFilterKeepsTheRowsItHoldsFor()
        {
            var instruments = FutureAndCall();
            typeof(Program).GetProperty("FormulaManager").SetValue(null, new FormulaManager());
            using (var form = new InstrumentListForm())
            {
                form.Show();
                var grid = Field<DataGridView>(form, "dgvInstruments");
                Until(() => Row(grid, instruments.Item1) != null && Row(grid, instruments.Item2) != null, "both rows");

                Field<ToolStripMenuItem>(form, "conditionalFormulaFilteringToolStripMenuItem").PerformClick();
                FormulaEntryForm entry = Application.OpenForms.OfType<FormulaEntryForm>().Single();
                Field<Control>(entry, "txtFormulaBox").Text = "Primary.Bid > 1000";
                entry.Controls.Find("btnOk", true).OfType<Button>().Single().PerformClick();

                Until(() => Row(grid, instruments.Item2) == null, "the call filtered out");
                Assert.NotNull(Row(grid, instruments.Item1));
                Assert.Equal("Primary.Bid > 1000", form.FilterFormula);

                Field<ToolStripMenuItem>(form, "removeConditionalFormulaFiltersToolStripMenuItem").PerformClick();
                Until(() => Row(grid, instruments.Item2) != null, "the call back");
            }
        }

        [Fact]
        public void MarketWindowShowingGreeksTakesAFilterThatHidesEveryRow()
        {
            var call = FutureAndCall().Item2;
            typeof(Program).GetProperty("FormulaManager").SetValue(null, new FormulaManager());
            using (var form = new InstrumentListForm())
            {
                form.Show();
                var grid = Field<DataGridView>(form, "dgvInstruments");
                Until(() => Row(grid, call) != null, "the call's row");
                Field<CheckBox>(Field<OrderEntry>(form, "orderEntry1"), "chkGreeks").Checked = true;
                int ticks = 0;
                Field<System.Windows.Forms.Timer>(form, "_greeksTimer").Tick += (sender, e) => ticks++;

                form.FilterFormula = "Primary.Bid > 100000";
                Assert.Equal(0, grid.Rows.Count);
                // the greeks timer ticks over the empty grid
                Until(() => ticks > 0 || s_thrown.Count > 0, "a tick of the greeks timer");
            }
        }

        [Fact]
        public void DepthLadderShowsLiveDepthPlacesAndCancelsOrdersAndRecentres()
        {
            IInstrument future = FutureAndCall().Item1;
            using (var form = new InstrumentDepthForm(future, new Account("SIM")))
            {
                form.Show();
                var ladder = Field<InstrumentDepthControl>(form, "idcMain");
                var panel = Field<Panel>(ladder, "pnlLadder");
                var working = Field<Label>(ladder, "lblWorking");
                Until(() => Field<DepthLists>(ladder, "_depth") != null && ladder.CenterPrice.IsValid, "the depth");
                DepthLists depth = Field<DepthLists>(ladder, "_depth");
                Until(() => Field<DepthLists>(ladder, "_depth") != depth, "a depth update");

                // the middle row takes the price the ladder is centred on; a click there in the Buy
                // column bids at it, a right click cancels
                Price price = future.GetPrice(future.DirectBid, -30);
                ladder.CenterPrice = price;
                int rowHeight = panel.Font.Height + 4, y = panel.ClientSize.Height / rowHeight / 2 * rowHeight + rowHeight / 2;
                Click(panel, MouseButtons.Left, ladder.BuyColumnWidth / 2, y, "OnMouseDown");
                Until(() => working.Text == "Working: buy 1, sell 0", "the working bid");
                Assert.Equal(price, future.Orders.Values.Single(x => x.SimpleStatus == SimpleOrderStatus.Working).LimitPrice);
                Click(panel, MouseButtons.Right, ladder.BuyColumnWidth / 2, y, "OnMouseDown");
                Until(() => working.Text == "Working: buy 0, sell 0", "the cancel");

                ladder.ResetCenterTick();
                Assert.InRange(ladder.CenterPrice.Decimal.Value, future.MergedBid.Decimal.Value - 1, future.MergedAsk.Decimal.Value + 1);

                int width = form.MinimumSize.Width;
                Field<ToolStripMenuItem>(form, "largeTextToolStripMenuItem").PerformClick();
                Assert.Equal(TextSize.Large, form.TextSize);
                Assert.Equal(12f, panel.Font.Size);
                Assert.Equal(form.MinimumSize.Width, form.Width);
                Assert.True(form.MinimumSize.Width >= width);
            }
        }

        [Fact]
        public void DepthColourEditorSavesItsColoursToTheLadder()
        {
            IInstrument future = FutureAndCall().Item1;
            using (var form = new InstrumentDepthForm(future))
            {
                form.Show();
                Field<ToolStripMenuItem>(form, "editColorsToolStripMenuItem").PerformClick();
                InstrumentDepthColorManagerForm editor = Application.OpenForms.OfType<InstrumentDepthColorManagerForm>().Single();
                var ladder = Field<InstrumentDepthControl>(form, "idcMain");
                Assert.Equal(ladder.BuyColumnBackColor, Field<Panel>(editor, "pnlBuy").BackColor);

                Field<Panel>(editor, "pnlBuy").BackColor = Color.Yellow;
                Field<Panel>(editor, "pnlAsk2").BackColor = Color.Orange;
                Field<Button>(editor, "btnSave").PerformClick();
                Assert.Equal(Color.Yellow, ladder.BuyColumnBackColor);
                Assert.Equal(Color.Orange, ladder.SellHighlightBackColor);
            }
        }

        [Fact]
        public void InstrumentManagerUnmatchesAnOptionAndMatchesItToTheChosenFuture()
        {
            var instruments = FutureAndCall();
            InstrumentManagerForm.Open();
            InstrumentManagerForm form = Application.OpenForms.OfType<InstrumentManagerForm>().Single();
            var matches = Field<DataGridView>(form, "dgvMatches");
            var options = Field<DataGridView>(form, "dgvOptions");
            Func<DataGridView, DataGridViewRow> callRow = grid => grid.Rows.Cast<DataGridViewRow>().FirstOrDefault(x => x.Cells[0].FormattedValue.Equals("ES Dec30 C5000"));
            Until(() => callRow(matches) != null, "the call among the matches");

            Choose(callRow(matches));
            Field<Button>(form, "btnUnmatch").PerformClick();
            Assert.Null(instruments.Item2.Underlying);
            Until(() => callRow(options) != null, "the call waiting for its future");

            Choose(callRow(options));
            var picker = Field<DataGridView>(Field<InstrumentPicker>(form, "instrumentPicker"), "dgvInstruments");
            Choose(picker.Rows.Cast<DataGridViewRow>().First(x => ((InstrumentPickerDataItem)x.DataBoundItem).Instrument == instruments.Item1));
            Field<Button>(form, "btnMatch").PerformClick();
            Assert.Same(instruments.Item1, instruments.Item2.Underlying);
            Assert.NotNull(callRow(matches));
            form.Close();
        }

        [Fact]
        public void OptionsSheetWorksOutTheoreticalValuesForTheStrikeRangeAndPrintsThem()
        {
            var instruments = FutureAndCall();
            // the series' other strikes, each a call and a put
            var options = new[] { "P5000", "C4950", "P4950", "C5050", "P5050" }.Select(x => (IInstrumentGreek)_adapter.OpenInstrument(Contract("OPTION", "ES Dec30 " + x))).ToList();
            Until(() => options.All(x => x.DirectBid.IsValid && x.Underlying == instruments.Item1), "the options");
            using (var form = new OptionsSheetForm())
            {
                form.Show();
                var picker = Field<DataGridView>(Field<InstrumentPicker>(form, "instrumentPicker"), "dgvInstruments");
                Until(() => picker.Rows.Count > 0, "the instruments to pick from");
                Choose(picker.Rows.Cast<DataGridViewRow>().First(x => ((InstrumentPickerDataItem)x.DataBoundItem).Instrument == instruments.Item1));
                // the future's strike range is that of its options
                Assert.Equal("4950 5050", Field<TextBox>(form, "txtStrikeStart").Text + " " + Field<TextBox>(form, "txtStrikeEnd").Text);
                foreach (var field in new[] { Tuple.Create("txtStrikeStart", "4900"), Tuple.Create("txtStrikeEnd", "5100"), Tuple.Create("txtStrikeInterval", "100"),
                    Tuple.Create("txtPriceStart", "4800"), Tuple.Create("txtPriceEnd", "5200"), Tuple.Create("txtPriceInterval", "200") })
                    Field<TextBox>(form, field.Item1).Text = field.Item2;
                Field<Button>(form, "btnSyncToSettlement").PerformClick();
                Assert.Equal(2, Field<DataGridView>(form, "dgvVols").Rows.Count);

                // the preview's document is printed as the preview would, and the dialogs closed
                int pages = 0;
                using (var timer = new System.Windows.Forms.Timer { Interval = 100 })
                {
                    timer.Tick += (sender, e) =>
                    {
                        var preview = Application.OpenForms.OfType<PrintPreviewDialog>().FirstOrDefault(x => x.Visible);
                        if (preview != null && pages == 0)
                        {
                            // the page the preview would draw, within 40 point margins of a letter page
                            PrintDocument document = preview.Document;
                            typeof(PrintDocument).GetMethod("OnBeginPrint", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(document, new object[] { new PrintEventArgs() });
                            using (var page = new Bitmap(850, 1100))
                            using (Graphics g = Graphics.FromImage(page))
                            {
                                var args = new PrintPageEventArgs(g, new Rectangle(40, 40, 770, 1020), new Rectangle(0, 0, 850, 1100), null);
                                typeof(PrintDocument).GetMethod("OnPrintPage", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(document, new object[] { args });
                                pages = args.HasMorePages ? -1 : 1;
                            }
                        }
                        // the preview's own message that this machine has no printer, then the preview
                        var message = Application.OpenForms.Cast<Form>().FirstOrDefault(x => x.Visible && x.GetType().Name == "MessageBoxForm");
                        if (message != null) message.DialogResult = DialogResult.OK;
                        else if (preview != null && pages != 0) preview.DialogResult = DialogResult.Cancel;
                    };
                    timer.Start();
                    Field<Button>(form, "btnPreview").PerformClick();
                }
                Assert.Equal(1, pages);

                var sheet = Field<DataGridView>(form, "DataGridView");
                Assert.Equal(new[] { "Price", "4900", "5000", "5100" }, sheet.Columns.Cast<DataGridViewColumn>().Select(x => x.HeaderText));
                Assert.Equal(new[] { "4800", "5000", "5200" }, sheet.Rows.Cast<DataGridViewRow>().Where(x => !x.IsNewRow).Select(x => (string)x.Cells[0].Value));
                Func<int, double> callValue = row => double.Parse(Regex.Match((string)sheet.Rows[row].Cells[2].Value, @"C: ([\d.]+), 0\.\d\d").Groups[1].Value);
                Assert.Matches(@"P: [\d.]+, -0\.\d\d", (string)sheet.Rows[1].Cells[2].Value);
                Assert.True(callValue(0) < callValue(1) && callValue(1) < callValue(2));
                Assert.Equal("", (string)sheet.Rows[1].Cells[1].Value);
            }
        }

        /// <summary>
        /// The rules of the grid's list: criteria per column (any one passes), columns together
        /// (all pass), empty values only when asked, and a removal told once at its own index.
        /// </summary>
        [Fact]
        public void FilterCriteriaSelectRowsAndRemovalsAreToldOnce()
        {
            var list = new SuperBindingList<FilterRow>();
            FilterRow a = new FilterRow("ES", 5000, 10), b = new FilterRow("NQ", 17500, 0), c = new FilterRow("ESZ", null, 3);
            list.Add(a);
            list.Add(b);
            list.Add(c);
            Assert.Equal(new[] { c, b, a }, Shown(list));

            list.AddFilter("Name", new StringContainsFilterCriterion("ES"));
            list.ApplyFilter();
            Assert.Equal(new[] { c, a }, Shown(list));

            list.AddFilter("Strike", new InclusiveRangeFilterCriterion<decimal>(4000, 6000));
            list.ApplyFilter();
            Assert.Equal(new[] { a }, Shown(list));
            list.SetIncludeNullValues("Strike", true);
            list.ApplyFilter();
            Assert.Equal(new[] { c, a }, Shown(list));

            list.AddFilter("Quantity", new InclusiveRangeFilterCriterion<decimal>(0, 5));
            list.ApplyFilter();
            Assert.Equal(new[] { c }, Shown(list));
            list.AddFilter("Quantity", new InclusiveRangeFilterCriterion<decimal>(10));
            list.ApplyFilter();
            Assert.Equal(new[] { c, a }, Shown(list));
            list.RemoveFilter("Name");
            list.RemoveFilter("Strike");
            list.AddFilter("Name", new DiscreetValueFilterCriterion("ES", false));
            list.ApplyFilter();
            Assert.Equal(new[] { c, b }, Shown(list));

            list.RemoveFilter("Name");
            list.RemoveFilter("Quantity");
            list.ApplyFilter();
            var told = new System.Collections.Generic.List<ListChangedEventArgs>();
            list.ListChanged += (sender, e) => told.Add(e);
            list.Remove(b);
            Assert.Equal(ListChangedType.ItemDeleted, told.Single().ListChangedType);
            Assert.Equal(1, told.Single().NewIndex);
            Assert.Equal(new[] { c, a }, Shown(list));

            // a sort shows the rows in its direction, and a row's index is where it is shown
            list.ApplySort(TypeDescriptor.GetProperties(typeof(FilterRow))["Name"], ListSortDirection.Ascending);
            Assert.Equal(new[] { a, c }, Shown(list));
            Assert.Equal(0, list.IndexOf(a));
        }

        /// <summary>The rows as the grid shows them, newest first.</summary>
        private static FilterRow[] Shown(SuperBindingList<FilterRow> list)
        {
            return Enumerable.Range(0, list.Count).Select(i => list[i]).ToArray();
        }

        public sealed class FilterRow
        {
            public FilterRow(string name, double? strike, uint quantity)
            {
                Name = name;
                Strike = strike;
                Quantity = quantity;
            }

            public string Name { get; private set; }
            public double? Strike { get; private set; }
            public uint Quantity { get; private set; }
        }

        /// <summary>
        /// Every column of the market grid reads a property of its rows, in both price formats.
        /// </summary>
        [Fact]
        public void MarketGridColumnsBindToTheRowsProperties()
        {
            using (var form = new InstrumentListForm())
            {
                var grid = Field<DataGridView>(form, "dgvInstruments");
                var entry = Field<OrderEntry>(form, "orderEntry1");
                var properties = TypeDescriptor.GetProperties(typeof(InstrumentListFormItem));
                foreach (PriceDisplayMode mode in new[] { PriceDisplayMode.Decimal, PriceDisplayMode.Native })
                {
                    entry.PriceDisplayMode = mode;
                    foreach (DataGridViewColumn column in grid.Columns)
                        Assert.True(properties[column.DataPropertyName] != null, column.HeaderText + " reads " + column.DataPropertyName);
                }
            }
        }
    }
}
