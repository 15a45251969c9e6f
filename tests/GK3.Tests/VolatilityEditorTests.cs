using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3;
using BRINENOR.GK3.Forms;
using BRINENOR.GK3.Strategies;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// The strategy window's volatility editor on formula strategies of the test adapter's
    /// instrument: their volatilities as a curve on its chart, a point dragged, a skew spread from
    /// it and the edits committed to the strategies.
    /// </summary>
    [Collection("Core")]
    public class VolatilityEditorTests : IDisposable
    {
        private static readonly object s_managerMutex = new object();
        private readonly CoreTestAdapter _adapter;
        private readonly Instrument _instrument;
        private readonly StrategyListForm _window;

        public VolatilityEditorTests()
        {
            CoreTestAdapter.StartCore();
            lock (s_managerMutex)
                if (Program.StrategyManager == null)
                    typeof(Program).GetProperty("StrategyManager").SetValue(null, new StrategyManager());
            _adapter = new CoreTestAdapter();
            _instrument = _adapter.Open("V" + Guid.NewGuid().ToString("N"), 0.25);
            ((CoreTestAdapter.TestInstrument)_instrument.AdapterInstrument).Quote(100, 100.25);
            _window = new StrategyListForm();
            _window.CreateControl();
        }

        public void Dispose()
        {
            _window.Dispose();
            _adapter.Dispose();
        }

        /// <summary>A strategy in the window with one buy order whose theo rises with its volatility, or one sell order.</summary>
        private FormulaStrategy NewStrategy(string name, double volatility, Side side = Side.Buy)
        {
            var strategy = Program.StrategyManager.Create<FormulaStrategy>();
            strategy.Instruments.Primary = _instrument;
            strategy.Name = name;
            strategy.AddOrder(new FormulaOrder(side == Side.Buy ? "Primary.Bid - 5 + Volatility * 10" : "Primary.Ask + 5", "1", side, OrderType.Limit,
                new Account("A1"), 10, volatility, true, strategy.GKParser, true, true));
            _window.AddStrategy(strategy);
            return strategy;
        }

        private static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        private VolatilityEditForm OpenEditor()
        {
            typeof(StrategyListForm).GetMethod("volatilityEditToolStripMenuItem_Click", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(_window, new object[] { null, EventArgs.Empty });
            var editor = Field<VolatilityEditForm>(_window, "_volWin");
            Application.DoEvents();
            return editor;
        }

        private static double[] Curve(Chart chart)
        {
            return chart.Series.FindByName("Bid0").Points.Select(x => Math.Round(x.YValues[0], 4)).ToArray();
        }

        private static void Mouse(Chart chart, string what, Point at)
        {
            typeof(Control).GetMethod(what, BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(chart, new object[] { new MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0) });
        }

        /// <summary>The chart's pixel of a strategy's place and a volatility, from the axes' linear scales.</summary>
        private static Point Pixel(Chart chart, int strategy, double volatility)
        {
            var area = chart.ChartAreas[0];
            Func<Axis, double, int> pixel = (axis, value) =>
                (int)Math.Round((value - axis.PixelPositionToValue(0)) / (axis.PixelPositionToValue(100) - axis.PixelPositionToValue(0)) * 100);
            return new Point(pixel(area.AxisX, strategy + 1), pixel(area.AxisY, volatility));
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

        [Fact]
        public void VolatilityEditorDragsAPointSkewsFromItAndCommitsToTheStrategies()
        {
            var strategies = new[] { NewStrategy("K95", 0.20), NewStrategy("K100", 0.22), NewStrategy("K105", 0.25) };
            var editor = OpenEditor();
            var chart = Field<Chart>(editor, "chrtVolatilityChart");
            Assert.Equal(new[] { 0.20, 0.22, 0.25 }, Curve(chart));
            Assert.Equal("K100", chart.Series.FindByName("Bid0").Points[1].AxisLabel);

            // the middle strategy's point dragged up to 24%, which its theo follows
            var drop = Pixel(chart, 1, 0.24);
            Mouse(chart, "OnMouseDown", Pixel(chart, 1, 0.22));
            Mouse(chart, "OnMouseMove", drop);
            Mouse(chart, "OnMouseUp", drop);
            double dragged = chart.ChartAreas[0].AxisY.PixelPositionToValue(drop.Y);
            Assert.Equal(0.24, dragged, 3);
            var rows = editor.VolatilityOrders;
            WaitFor(() => rows[1].Volatility == dragged, "the drag in the grid");
            // 100 - 5 + 2.4, rounded down to the tick for a buy
            Assert.Equal(97.25, rows[1].TheoPrice);
            Assert.Equal("Skew from: K100", Field<Button>(editor, "btnSkew").Text);

            // a skew of 1 point down the strikes and 2 up
            Field<NumericUpDown>(editor, "nudDown").Value = 1;
            Field<NumericUpDown>(editor, "nudUp").Value = 2;
            Field<Button>(editor, "btnSkew").PerformClick();
            Assert.Equal(new[] { Math.Round(dragged + 0.01, 4), Math.Round(dragged, 4), Math.Round(dragged + 0.02, 4) }, Curve(chart));
            Assert.Equal(0.22, strategies[1].Bids.Single().Volatility);

            // the outer rows picked in the grid and nudged up by the arrow key, a quarter point
            var grid = Field<DataGridView>(editor, "dgvStrategies");
            grid.ClearSelection();
            grid.Rows[0].Selected = grid.Rows[2].Selected = true;
            Field<ComboBox>(editor, "cmbDummy").Focus();
            editor.GetType().GetMethod("VolatilityEditForm_KeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(editor, new object[] { editor, new KeyEventArgs(Keys.Up) });
            var committed = new[] { dragged + 0.0125, dragged, dragged + 0.0225 };
            Assert.Equal(committed.Select(x => Math.Round(x, 4)), Curve(chart));
            WaitFor(() => Math.Abs(rows[2].Volatility.Value - committed[2]) < 1e-9, "the nudge in the grid");

            Field<Button>(editor, "btnCommit").PerformClick();
            Assert.Equal(committed.Select(x => Math.Round(x, 9)), strategies.Select(x => Math.Round(x.Bids.Single().Volatility, 9)));
            editor.Close();
        }

        [Fact]
        public void ExponentialSkewGrowsItsStepByOneUnitEachStrike()
        {
            foreach (var name in new[] { "K90", "K95", "K100", "K105", "K110" })
                NewStrategy(name, 0.20);
            // a strategy that only sells has no point on the bid curve
            NewStrategy("K115", 0.20, Side.Sell);
            var editor = OpenEditor();
            var grid = Field<DataGridView>(editor, "dgvStrategies");
            grid.ClearSelection();
            grid.Rows[4].Selected = true;
            Field<NumericUpDown>(editor, "nudDown").Value = 0.5m;
            Field<CheckBox>(editor, "chkExponential").Checked = true;
            Field<Button>(editor, "btnSkew").PerformClick();
            Assert.Equal(new[] { 0.235, 0.22, 0.21, 0.205, 0.20 }, editor.VolatilityOrders.Take(5).Select(x => Math.Round(x.Volatility.Value, 9)));
            // the chart keeps one point a row, in the rows' order
            var points = Field<Chart>(editor, "chrtVolatilityChart").Series.FindByName("Bid0").Points;
            Assert.Equal(new[] { "K90", "K95", "K100", "K105", "K110", "K115" }, points.Select(x => x.AxisLabel));
            editor.Close();
        }

        [Fact]
        public void GridEditorTakesAVolatilityOnEnterAndPassesOverRowsWithNoOrderInTheShownSeries()
        {
            NewStrategy("K95", 0.20);
            NewStrategy("K100", 0.22);
            NewStrategy("K105", 0.20, Side.Sell);
            var editor = OpenEditor();
            var box = Field<NumericUpDown>(editor, "nudVolEdit");
            var column = Field<DataGridViewColumn>(editor, "volatilityPercentDataGridViewTextBoxColumn").Index;
            Action<string, EventArgs> handle = (name, e) =>
                editor.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(editor, new object[] { editor, e });
            Action<int> click = row => handle("dgvStrategies_CellMouseClick",
                new DataGridViewCellMouseEventArgs(column, row, 0, 0, new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)));
            Action enter = () => handle("nudVolEdit_KeyDown", new KeyEventArgs(Keys.Return));

            // 21% typed into the first row is taken, and the editor moves down a row
            click(0);
            box.Value = 21;
            enter();
            Assert.Equal(0.21, editor.VolatilityOrders[0].Volatility.Value, 9);
            Assert.True(box.Visible);
            // the seller has no bid, so Enter on the row above it hides the editor, a click on it opens none,
            // and a scroll while no cell is edited leaves it hidden
            enter();
            Assert.False(box.Visible);
            click(2);
            Assert.False(box.Visible);
            handle("dgvStrategies_Scroll", new ScrollEventArgs(ScrollEventType.SmallIncrement, 1));
            Assert.False(box.Visible);
            editor.Close();
        }
    }
}
