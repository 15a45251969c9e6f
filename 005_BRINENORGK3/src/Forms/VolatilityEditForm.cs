/*
 * Lets the user edit the volatilities of working copies of the listed formula strategies and, on
 * commit, writes them back to the original strategies. The copies live in Strategies, and each
 * grid row (VolatilityEditOrder) links an original, its copy and the order at the bid or ask level
 * chosen in cmbShow. The chart has one line series per level, with one point per row in row order,
 * so point i of every series belongs to row i. Edits come from dragging points, arrow keys, the
 * overlay numeric editor, skew, or syncing to implied volatility; drag edits are queued in
 * _changedOrders and applied by tmrUpdater. ListChanged and BeforeRemove on OriginalStrategies
 * keep rows and chart in step, except for three seconds after a commit.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Properties;

namespace BRINENOR.GK3.Forms
{
	[SuppressUnmanagedCodeSecurity]
	internal partial class VolatilityEditForm : Form
	{
		#region Properties
        /// <summary>
        /// Wraps the caller's strategy list; its ListChanged and BeforeRemove events drive the
        /// resync handlers, and commits write into its FormulaStrategy items.
        /// </summary>
        public ControlBindingList OriginalStrategies { get; private set; }
		/// <summary>
		/// One copy per FormulaStrategy in OriginalStrategies, made with Copy(); edits change these
		/// until Commit Changes copies them back. SetShowSource sizes the level list from the
		/// largest bid and ask counts found here.
		/// </summary>
		public List<FormulaStrategy> Strategies { get; private set; }
        /// <summary>
        /// One row per strategy, bound to the grid through volatilityEditOrderBindingSource; its
        /// current order, sorted or not, is the point order of every chart series and the order
        /// skew walks through.
        /// </summary>
        public SortableBindingList<VolatilityEditOrder> VolatilityOrders { get; private set; }
		#endregion

        #region Fields
        /// <summary>
        /// Set by a plain mouse down on a data point and cleared on mouse up; while it is non-null,
        /// MouseMove drags that point instead of showing hover details.
        /// </summary>
        private HitTestResult _hitTestResult;
        /// <summary>
        /// Points shown in DarkGoldenrod; each keeps its earlier color in Tag, which
        /// RemoveSelectedPoint and the blank-click path restore.
        /// </summary>
        private readonly List<DataPoint> _selectedPoints;
        /// <summary>
        /// Anchor of a shift-click range as (series, point index); null means the next shift click
        /// starts a new selection.
        /// </summary>
        private Tuple<Series, int> _lastSelectedPointIndex;
        /// <summary>
        /// One-second timer that refreshes the implied volatility series while its check box is
        /// ticked.
        /// </summary>
        private readonly Timer _greekTimer;
        /// <summary>
        /// Supplies the starting nudge increment and receives each new one.
        /// </summary>
        private StrategyListForm _owner;
        /// <summary>
        /// The grid cell the nudVolEdit overlay is editing; Enter and Leave write the overlay value
        /// into that cell's row.
        /// </summary>
        private DataGridViewCell _volEditingCell;
        private bool _showImpliedVolatility;
        private decimal _nudgeIncrement;
        /// <summary>
        /// Three-second timer started by a commit; its tick turns listenToUpdates back on and stops
        /// itself, so it runs once per commit.
        /// </summary>
        private Timer _ignoreUpdatesTimer;
        /// <summary>
        /// Row that skew steps away from; set only through SkewOrder so the skew button text
        /// follows it.
        /// </summary>
        private VolatilityEditOrder _skewOrder;
        /// <summary>
        /// Backing field of _hoveringLegendItem, whose setter also recolors the item and switches
        /// the cursor.
        /// </summary>
        private LegendItem __hoveringLegendItem;
        /// <summary>
        /// Row of the cell under the overlay editor; -1 means no overlay is open, and the scroll
        /// handler then does nothing.
        /// </summary>
        private int _currentRowIndex = -1;
        private int _currentColumnIndex;
        /// <summary>
        /// True while UpdateShowSelection reselects grid rows, so dgvStrategies_SelectionChanged
        /// does not rebuild the chart selection for each row.
        /// </summary>
        private bool _suppressDgvSelectionChanged;
        /// <summary>
        /// True only while the constructors run; InitializeChart skips clearing series and the
        /// ItemAdded path skips rebuilding the chart during that time.
        /// </summary>
        private readonly bool _firstInit = true;
        /// <summary>
        /// Volatility change per arrow key press, as a fraction: 0.0025 is a quarter of a
        /// percentage point. NudgeIncrement replaces it with its value divided by 100.
        /// </summary>
        private double _arrowKeyIncrementSize = 0.0025;

        /// <summary>
        /// Colors handed out in turn to ask series; the thirteenth ask series wraps back to Red.
        /// </summary>
        private readonly Color[] _askColors =
        {
            Color.Red, Color.IndianRed, Color.DarkRed, Color.OrangeRed, Color.Maroon, Color.Brown,
            Color.Firebrick, Color.LightCoral, Color.Tomato, Color.Crimson, Color.Coral, Color.Salmon
        };

        /// <summary>
        /// Colors handed out in turn to bid series, wrapping the same way after twelve.
        /// </summary>
        private readonly Color[] _bidColors =
        {
            Color.Blue, Color.DarkBlue, Color.MidnightBlue, Color.SkyBlue, Color.CadetBlue, Color.CornflowerBlue,
            Color.DarkSlateBlue, Color.DeepSkyBlue, Color.DodgerBlue, Color.LightBlue, Color.MediumBlue, Color.RoyalBlue
        };

        /// <summary>
        /// When false, OriginalStrategies_ListChanged returns at once; a commit clears it and
        /// _ignoreUpdatesTimer sets it again.
        /// </summary>
        private bool listenToUpdates = true;

        /// <summary>
        /// Pending drag edits as (row, order of the copy, new volatility fraction), drained every
        /// tick by tmrUpdater_Tick. Tuple equality compares members, so a repeated identical triple
        /// is stored once, while the same order with two values gives two entries.
        /// </summary>
        private readonly HashSet<Tuple<VolatilityEditOrder, FormulaOrder, double>> _changedOrders =
            new HashSet<Tuple<VolatilityEditOrder, FormulaOrder, double>>();
        #endregion

		#region Public Methods
        /// <summary>
        /// Builds the controls and starts the timers; the strategy list and the chart are filled by
        /// the other constructor. Timers are created with components so the designer's Dispose
        /// disposes them with the form.
        /// </summary>
        public VolatilityEditForm(StrategyListForm owner)
        {
            InitializeComponent();
            // Removes the placeholder series the designer adds, so only series built from
            // OrderSeriesItem values remain.
            chrtVolatilityChart.Series.Clear();
            lblPrice.Text = String.Empty;
            lblSide.Text = String.Empty;
            lblVolatility.Text = String.Empty;
            lblStrategy.Text = String.Empty;
            _selectedPoints = new List<DataPoint>();
            Strategies = new List<FormulaStrategy>();
            VolatilityOrders = new SortableBindingList<VolatilityEditOrder>();
            // Starts applying queued drag edits; the designer sets its interval to 17 ms.
            tmrUpdater.Start();
            nudVolEdit.Increment = 0.25M;

            // Refreshes implied volatilities once a second for as long as the form lives.
            _greekTimer = new Timer(components) { Interval = 1000 };
            _greekTimer.Tick += Greek_TimerTick;
            _greekTimer.Start();

            // Created stopped; only btnCommit_Click starts it.
            _ignoreUpdatesTimer = new Timer(components) { Interval = 3000 };
            _ignoreUpdatesTimer.Tick += IgnoreUpdatesTimer_Tick;

            _owner = owner;
            
            // Assigning a value different from the current one raises ValueChanged, whose handler
            // sets NudgeIncrement; an equal value raises nothing, and the defaults set above stay
            // in use.
            nudNudgeIncrement.Value = owner.VolatilityNudgeIncrement;
        }

        /// <summary>
        /// The calls run in a fixed order: rows and copies first, then the level list built from
        /// the copies, then the chart built from that list, then the selection handler that
        /// highlights the first level and fills each row's Order, theo and market values.
        /// </summary>
        public VolatilityEditForm(BindingList<StrategyBase> strategies, StrategyListForm owner) : this(owner)
        {
            OriginalStrategies = new ControlBindingList(strategies, this);
            // Must run before SetShowSource, which reads Strategies to decide how many bid and ask
            // levels exist.
            InitializeVolatilityStrategies();
            // Subscribed only after the initial rows exist, so building them raises no handler.
            OriginalStrategies.ListChanged += OriginalStrategies_ListChanged;
            OriginalStrategies.BeforeRemove += OriginalStrategies_BeforeRemove;
            SetShowSource();
            // Reads cmbShow.DataSource, so SetShowSource must already have run.
            InitializeChart();
            // Called directly because setting the data source may not raise the event in every
            // case; it highlights the selected series and loads the shown level into every row.
            cmbShow_SelectedIndexChanged(cmbShow, EventArgs.Empty);
            // From here on, ItemAdded rebuilds the chart and InitializeChart clears old series
            // before adding.
            _firstInit = false;
        }
        #endregion

		#region Key Handeling
		/// <summary>
		/// Reports Up and Down as input keys of the form, which, with KeyPreview on, lets
		/// VolatilityEditForm_KeyDown use them to nudge selected points.
		/// </summary>
		protected override bool IsInputKey(Keys keyData)
		{
			switch (keyData)
			{
				case Keys.Up:
				case Keys.Down:
					return true;
				default:
					return base.IsInputKey(keyData);
			}
		}
		#endregion

		#region Initialization
        /// <summary>
        /// Rebuilds the levels offered in cmbShow from the copies: Bid0 up to the largest bid count
        /// minus one, and Ask0 up to the largest ask count minus one. For copies with two bids and
        /// three asks, and one bid and no asks, the items are Bid0, Bid1, Ask0, Ask1 and Ask2.
        /// </summary>
        public void SetShowSource()
        {
            // store last selected item
            object oldSel = null;
            // Kept so the user's level stays selected after the list is replaced.
            if (cmbShow.SelectedItem != null)
                oldSel = cmbShow.SelectedItem;
            
            // set datasource, enable selection
            if (Strategies.Count == 0)
            {
                // Max over an empty list throws, so with no strategies the list is emptied here
                // and the method returns.
                cmbShow.DataSource = new OrderSeriesItem[0];
                return;
            }

            // A level count of zero makes Range produce nothing, so a side no strategy has adds no
            // items; the array also becomes the series list for InitializeChart, ReinitializeChart
            // and commit.
            cmbShow.DataSource = new HashSet<OrderSeriesItem>(
                Enumerable.Range(0, Strategies.Max(
                    strat => strat.Bids.Count()))
                    .Select(i => new OrderSeriesItem(Side.Buy, i))
                    .Concat(
                        Enumerable.Range(0, Strategies.Max(
                            strat => strat.Asks.Count()))
                            .Select(i => new OrderSeriesItem(Side.Sell, i))))
                .ToArray();
            // The new items are new instances; Contains matches by side and index through
            // OrderSeriesItem.Equals, so an old Bid1 finds the new Bid1.
            if (oldSel != null && cmbShow.Items.Contains(oldSel))
                cmbShow.SelectedItem = oldSel;
        }

		/// <summary>
		/// Rebuilds every row and copy from OriginalStrategies, so any uncommitted edit in the
		/// copies is dropped; items that are not FormulaStrategy get no row.
		/// </summary>
		private void InitializeVolatilityStrategies()
		{
			VolatilityOrders.Clear();
            Strategies.Clear();
            foreach (var origStrat in OriginalStrategies.OfType<FormulaStrategy>())
            {
                // The copy takes all edits, and the original is written only by a commit.
                var strategy = (FormulaStrategy)origStrat.Copy();
                Strategies.Add(strategy);

                // The row starts with no Order, no volatility and no chart points;
                // UpdateShowSelection and the chart builders fill these.
                var volOrder = new VolatilityEditOrder(origStrat, strategy, origStrat.Name);

                VolatilityOrders.Add(volOrder);
            }
            // Rebinding makes the grid show the rebuilt rows.
            volatilityEditOrderBindingSource.DataSource = VolatilityOrders;

		    foreach (DataGridViewColumn dgvColumn in dgvStrategies.Columns)
		    {
                // keep sorting enabled after the form has been reopened
		        dgvStrategies.Columns[dgvColumn.Name].SortMode = DataGridViewColumnSortMode.Automatic;
		    }
		}

        /// <summary>
        /// Builds one line series per level and one point per row, with an empty placeholder where
        /// a strategy lacks that level, so every series has exactly one point per row in row order.
        /// Volatilities are read from the originals, which match the copies when this runs.
        /// </summary>
        private void InitializeChart()
        {
            // Counters into the color arrays; bids and asks advance separately.
            int askIndex = 0;
            int bidIndex = 0;

            // reset chart series if opening/closing happens
            if (!_firstInit)
            {
                chrtVolatilityChart.Series.Clear();
            }

            // DataSource is the array set by SetShowSource, so that method must have run first.
            foreach (OrderSeriesItem orderSeries in (IEnumerable<OrderSeriesItem>)cmbShow.DataSource)
            {
                // The item in Tag lets the mouse handlers find the side and level of a hit series,
                // and the name is what FindByName and the legend use.
                var series = new Series(orderSeries.Name) { Tag = orderSeries };
                chrtVolatilityChart.Series.Add(series);
                series.ChartType = SeriesChartType.Line;
                series.MarkerSize = 8;
                series.MarkerStyle = MarkerStyle.Square;
                
                // Level within the strategy's bids or asks that this series shows.
                int index = orderSeries.Index;

                switch (orderSeries.Side)
                {
                    case Side.Sell:
                        // askIndex is used, then advanced, and reset once it passes the last
                        // color, so the colors repeat every twelve ask series.
                        series.Color = _askColors[askIndex++];
                        if (askIndex >= _askColors.Length)
                            askIndex = 0;
                        break;
                    case Side.Buy:
                        series.Color = _bidColors[bidIndex++];
                        if (bidIndex >= _bidColors.Length)
                            bidIndex = 0;
                        break;
                }

                foreach (VolatilityEditOrder order in VolatilityOrders)
                {
                    DataPoint point = null;

                    switch (orderSeries.Side)
                    {
                        case Side.Sell:
                            // A strategy has this level only when it has more asks than the index;
                            // with two asks, Ask2 gets a placeholder.
                            if (order.OriginalStrategy.Asks.Count() > index)
                            {
                                // X value 0 for every point; the points are laid out in insertion
                                // order and the axis label shows the strategy name.
                                point = new DataPoint(0, order.OriginalStrategy.Asks.ElementAt(index).Volatility)
                                            {
                                        AxisLabel = order.OriginalStrategy.Name
                                    };
                            }
                            break;
                        case Side.Buy:
                            if (order.OriginalStrategy.Bids.Count() > index)
                            {
                                point = new DataPoint(0, order.OriginalStrategy.Bids.ElementAt(index).Volatility)
                                            {
                                        AxisLabel = order.OriginalStrategy.Name
                                    };
                            }
                            break;
                    }
                    if (point != null)
                    {
                        // The point goes into both the series and the row's Points, so a row holds
                        // one point for each series in which it has that level.
                        series.Points.Add(point);
                        order.Points.Add(point);
                    }
                    else
                    {
                        // A placeholder belongs to no row; it only keeps the next row's point at
                        // the right position.
                        series.Points.Add(CreateEmptyDataPoint);
                    }
                }
            }

            // Redraws the chart with the new series.
            chrtVolatilityChart.Update();
        }

        /// <summary>
        /// Redraws only the series of the shown level, taking values from each row's Volatility,
        /// which grid edits, skew and sync change. Afterwards the series again holds one point per
        /// row in row order.
        /// </summary>
        private void UpdateChart()
        {
            if (chrtVolatilityChart == null || chrtVolatilityChart.IsDisposed)
                return;
            // Series are named after their OrderSeriesItem, so the selected item's name finds its
            // series.
            Series series = chrtVolatilityChart.Series.FindByName(((OrderSeriesItem)cmbShow.SelectedItem).Name);
            if (series == null)
                return;

            // The list is copied first because RemoveSelectedPoint takes points out of it; each
            // point gets its pre-selection color back.
            foreach (DataPoint point in _selectedPoints.ToArray())
            {
                RemoveSelectedPoint(point);
            }

            // The empty placeholders belong to no order, so they are dropped here and made again
            // below, keeping one point per row in the rows' order.
            foreach (DataPoint empty in series.Points.Where(x => x.IsEmpty).ToList())
                series.Points.Remove(empty);

            foreach (VolatilityEditOrder order in VolatilityOrders)
            {
                // Finds the one point of this series that the row owns; it is removed and a new
                // point is appended, so points end up in the rows' order.
                var oldPoint = series.Points.FirstOrDefault(x => order.Points.Contains(x));
                order.Points.Remove(oldPoint);
                series.Points.Remove(oldPoint);
                // Volatility is null when the row has no order at the shown level, and such a row
                // gets a placeholder.
                if (order.Volatility.HasValue)
                {
                    DataPoint newPoint = new DataPoint(0, order.Volatility.Value)
                    {
                        AxisLabel = order.OriginalStrategy.Name,
                    };
                    series.Points.Add(newPoint);
                    order.Points.Add(newPoint);
                }
                else
                {
                    series.Points.Add(CreateEmptyDataPoint);
                }
            }

            // Lets the chart recompute its axis ranges for the new values.
            chrtVolatilityChart.ResetAutoValues();
        }
		#endregion

		#region Update Listener
        /// <summary>
        /// Keeps rows and chart in step with changes to the original strategies. A rename updates
        /// labels; other property changes reload prices and, except for theo price changes, refresh
        /// volatilities from the originals and rebuild the level list and chart; an added strategy
        /// gets a new copy and row.
        /// </summary>
        private void OriginalStrategies_ListChanged(object sender, ListChangedEventArgs e)
        {
            if (!listenToUpdates)
                return;

            switch (e.ListChangedType)
            {
                case ListChangedType.ItemChanged:
                    {
                        // pull out the corresponding volatility edit order
                        if (e.NewIndex > OriginalStrategies.Count - 1) return;
                        // Only formula strategies have rows.
                        var origStrat = OriginalStrategies[e.NewIndex] as FormulaStrategy;
                        if (origStrat == null)
                            return;
                        // Matched by reference, since each row holds the very original object.
                        VolatilityEditOrder volOrder = VolatilityOrders.FirstOrDefault(x => x.OriginalStrategy == origStrat);
                        
                        // name
                        if (volOrder != null)
                        {
                            if (e.PropertyDescriptor != null && e.PropertyDescriptor.Name == "Name") // name check
                            {
                                volOrder.Strategy.Name = origStrat.Name;
                                volOrder.Name = origStrat.Name;
                                // Renames the chart's axis labels as well as the grid cell.
                                UpdateChartLabels();
                            }
                        }
                        // Without a shown order, price function or primary instrument there is
                        // nothing to price.
                        if (volOrder == null || volOrder.PriceFunction == null || volOrder.OriginalStrategy.Instruments.Primary == null)
                            return;

                        // update volatility order theo values (this will be overwritten if price actually changes)
                        volOrder.Order.GKParser.Variables.Volatility.Value = volOrder.Volatility.Value;
                        // The row's volatility has just been pushed into the parser, so the theo
                        // below uses the edited volatility, not the original's.
                        IInstrument instrument = volOrder.OriginalStrategy.Instruments.Primary;
                        volOrder.TheoPrice = (double)instrument.GetPrice(PriceDecimal.Custom(volOrder.PriceFunction()), volOrder.Order.Side).Custom;
                        // A buy compares against the merged bid and a sell against the merged ask.
                        volOrder.MarketPrice = (double)(volOrder.Order.Side == Side.Buy
                                                            ? instrument.MergedBid
                                                            : instrument.MergedAsk).Custom;

                        if (e.PropertyDescriptor == null)
                            return;
                        // Theo price changes happen often; they only need the price refresh done
                        // above.
                        switch (e.PropertyDescriptor.Name)
                        {
                            // theo prices need not reinitialize everything
                            case "TheoBid":
                            case "TheoAsk":
                                return;

                            // reinitialize a few things "completely" (important for things like orders disappearing)
                            default:
                                // The shown level, used to decide which copied volatility also
                                // goes into the row.
                                var item = (OrderSeriesItem)cmbShow.SelectedItem;

                                // check bids and asks orders count for vol edit/original strat (basically, checking "if order count has changed")
                                if (volOrder.Strategy != null && volOrder.Strategy.Asks != null && volOrder.Strategy.Bids != null)
                                {
                                    // A different number of bids or asks means levels came or
                                    // went, so every row and copy is rebuilt from the originals,
                                    // dropping all uncommitted edits.
                                    if (volOrder.Strategy.Asks.Count() != origStrat.Asks.Count() || volOrder.Strategy.Bids.Count() != origStrat.Bids.Count())
                                    {
                                        InitializeVolatilityStrategies();
                                    }
                                    else
                                    {
                                        // Same shape: each level's volatility is copied from the
                                        // original into the copy, and the shown level also into
                                        // the row, replacing that strategy's uncommitted edits.
                                        for (int i = 0; i < origStrat.Asks.Count(); i++)
                                        {
                                            volOrder.Strategy.Asks.ElementAt(i).Volatility = origStrat.Asks.ElementAt(i).Volatility;
                                            if (item.Side == Side.Sell && item.Index == i)
                                                volOrder.Volatility = volOrder.Strategy.Asks.ElementAt(i).Volatility;
                                        }

                                        for (int i = 0; i < origStrat.Bids.Count(); i++)
                                        {
                                            volOrder.Strategy.Bids.ElementAt(i).Volatility = origStrat.Bids.ElementAt(i).Volatility;
                                            if (item.Side == Side.Buy && item.Index == i)
                                                volOrder.Volatility = volOrder.Strategy.Bids.ElementAt(i).Volatility;
                                        }
                                    }
                                }

                                // The level list is rebuilt because the largest bid or ask count
                                // may have changed.
                                SetShowSource();
                                // Reloads each row's Order, volatility, theo and market for the
                                // shown level; ReinitializeChart then reads the volatilities from
                                // the copies.
                                UpdateShowSelection();
                                ReinitializeChart();
                                UpdateShowSelection();
                                break;
                        }
                    }
                    return;

                // handle only if adding after this form is opened, initialization is taken care of elsewhere
                case ListChangedType.ItemAdded:
                    {
                        // The new strategy's copy and row go to the end, so its points are
                        // appended to each series when the chart is rebuilt.
                        var origStrat = OriginalStrategies[e.NewIndex] as FormulaStrategy;
                        if (origStrat == null)
                            return;
                        var copyStrat = (FormulaStrategy)origStrat.Copy();
                        Strategies.Add(copyStrat);
                        var volOrder = new VolatilityEditOrder(origStrat, copyStrat, origStrat.Name);

                        // market stuff
                        var instrument = volOrder.OriginalStrategy.Instruments.Primary;
                        if (volOrder.Order != null)
                        {
                            volOrder.MarketPrice = (double)(volOrder.Order.Side == Side.Buy
                                                                ? instrument.MergedBid
                                                                : instrument.MergedAsk).Custom;
                        }

                        // Adding to the bound list shows the new row in the grid.
                        VolatilityOrders.Add(volOrder);

                        // redo chart stuff
                        SetShowSource();
                        // Fills the new row's Order and prices for the shown level.
                        UpdateShowSelection();
                        // During construction the constructor builds the chart itself afterwards.
                        if (!_firstInit)
                            ReinitializeChart();
                    }
                    break;
            }
        }

        /// <summary>
        /// Runs once after a commit: list changes are listened to again and the timer stops until
        /// the next commit.
        /// </summary>
        public void IgnoreUpdatesTimer_Tick(object sender, EventArgs e)
        {
            listenToUpdates = true;
            _ignoreUpdatesTimer.Stop();
        }

        /// <summary>
        /// Only the first point of each row is relabeled; AxisLabel is set per point.
        /// </summary>
        private void UpdateChartLabels()
        {
            foreach (VolatilityEditOrder volOrder in VolatilityOrders)
            {
                if (volOrder.Points.Count > 0)
                    volOrder.Points[0].AxisLabel = volOrder.OriginalStrategy.Name;
            }
            chrtVolatilityChart.Update();
        }

        /// <summary>
        /// Runs before the item leaves the list, so NewIndex still addresses the strategy being
        /// removed; its copy and row are removed and the chart rebuilt without them.
        /// </summary>
        private void OriginalStrategies_BeforeRemove(object sender, ListChangedEventArgs e)
        {
            if (e.ListChangedType == ListChangedType.ItemDeleted)
            {
                // pull out corresponding volatility edit order, remove it from lists
                var origStrat = OriginalStrategies[e.NewIndex] as FormulaStrategy;
                if (origStrat == null)
                    return;

                VolatilityEditOrder volOrder = VolatilityOrders.FirstOrDefault(x => x.OriginalStrategy == origStrat);
                if (volOrder == null)
                    return;
                Strategies.Remove(volOrder.Strategy);
                VolatilityOrders.Remove(volOrder);
                SetShowSource();
                ReinitializeChart();
            }
        }
		#endregion

        #region Commit to Strategies

        /// <summary>
        /// Closing raises FormClosing, which detaches the list handlers.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Copies every level's volatility from each copy into its original, then has the original
        /// refresh. The update calls run once per row per level, so five levels and ten rows make
        /// fifty calls of each.
        /// </summary>
        private void btnCommit_Click(object sender, EventArgs e)
		{
            // ignore list change events caused by the commit until the timer re-enables them
            listenToUpdates = false;
            // The writes below raise list changes on the originals; for three seconds those are
            // ignored instead of reloading rows the form just wrote from.
            _ignoreUpdatesTimer.Start();

		    // actual workflow to commit changes to strategies (setting vol for all orders)
            foreach (OrderSeriesItem orderSeries in (IEnumerable<OrderSeriesItem>)cmbShow.DataSource)
            {
                // Level shown by this series, applied to every row that has it.
                int index = orderSeries.Index;
                var side = orderSeries.Side;

                foreach (VolatilityEditOrder order in VolatilityOrders)
                {
                    switch (side)
                    {
                        case Side.Sell:
                            if (order.OriginalStrategy.Asks.Count() > index)
                            {
                                order.OriginalStrategy.Asks.ElementAt(index).Volatility = order.Strategy.Asks.ElementAt(index).Volatility;
                            }
                            break;
                        case Side.Buy:
                            if (order.OriginalStrategy.Bids.Count() > index)
                            {
                                order.OriginalStrategy.Bids.ElementAt(index).Volatility = order.Strategy.Bids.ElementAt(index).Volatility;
                            }
                            break;
                    }
                    // make sure to do this at the original strategy or nothing will change
                    order.OriginalStrategy.ForceUpdate();
                    // Runs after ForceUpdate so the order display follows the new volatilities.
                    order.OriginalStrategy.UpdateUIOrders();
                }
            }
            // Reloads theo and market prices now that the originals changed.
            UpdateShowSelection();
			// cmbDummy's focus is what enables arrow-key nudging in VolatilityEditForm_KeyDown.
			cmbDummy.Focus();
		}

        /// <summary>
        /// Points each row at its copy's order for the shown side and level, or at null when the
        /// copy has no such level; the Order setter then loads the row's volatility, price function
        /// and prices. Grid notifications are paused during the loop, followed by one reset, and
        /// the selected rows are reselected afterwards.
        /// </summary>
        private void UpdateShowSelection()
        {
            var selection = (OrderSeriesItem)cmbShow.SelectedItem;
            if (selection == null)
                return;
            var side = selection.Side;
            var isBuy = side == Side.Buy;
            // The side's enum value is reused as the rounding option passed to GetPrice.
            RoundingOption rounding = (RoundingOption)side;
            var index = selection.Index;
            
            // Row indexes are saved because the reset below redraws the rows; the same indexes are
            // selected again afterwards.
            var selectedOrderIndex = new List<int>(dgvStrategies.SelectedRows.Count);
            foreach (DataGridViewRow dgvRow in dgvStrategies.SelectedRows)
                selectedOrderIndex.Add(dgvRow.Index);

            // Paused so the grid does not redraw for every property a row raises.
            VolatilityOrders.RaiseListChangedEvents = false;
            foreach (var volOrder in VolatilityOrders.ToArray())
            {
                var strategy = volOrder.Strategy;
                var orders = isBuy ? strategy.Bids : strategy.Asks;

                FormulaOrder entry = null;
                // Pairs each order with its position and stops at the shown index, leaving entry
                // null when the copy has fewer orders.
                foreach (var pair in orders.Select((x, i) => MakePair.Do(i, x)))
                {
                    if (index == pair.Key)
                    {
                        entry = pair.Value;
                        break;
                    }
                }
                // Setting Order loads Volatility from the entry, or clears Volatility,
                // PriceFunction and TheoPrice when entry is null.
                volOrder.Order = entry;
                if (entry != null && volOrder.PriceFunction != null && volOrder.OriginalStrategy.Instruments.Primary != null)
                {
                    // The Order setter has just loaded Volatility from this entry, so it has a
                    // value here.
                    entry.GKParser.Variables.Volatility.Value = volOrder.Volatility.Value;
                    var instrument = volOrder.OriginalStrategy.Instruments.Primary;
                    volOrder.TheoPrice = (double)instrument.GetPrice(PriceDecimal.Custom(volOrder.PriceFunction()), rounding).Custom;
                    volOrder.MarketPrice = (double)(isBuy
                                                        ? instrument.MergedBid
                                                        : instrument.MergedAsk).Custom;
                }
            }
            // Set before the reset so the grid's selection events during reselection do not
            // rebuild the chart selection.
            _suppressDgvSelectionChanged = true;
            VolatilityOrders.RaiseListChangedEvents = true;
            // One refresh of all rows after the paused loop.
            VolatilityOrders.ResetBindings();

            // The row count is unchanged by this method, so the saved indexes still address rows.
            foreach (var row in selectedOrderIndex)
            {
                dgvStrategies.Rows[row].Selected = true;
            }
            _suppressDgvSelectionChanged = false;
        }
        #endregion

        #region Chart Mouse Events

        /// <summary>
        /// Switches the shown level: the grid selection is cleared, the rows reload for the new
        /// level, the previously highlighted series goes back to size-8 squares, and the new one
        /// gets size-14 diamonds.
        /// </summary>
        private void cmbShow_SelectedIndexChanged(object sender, EventArgs e)
        {
            // clear selections in data grid view
            dgvStrategies.ClearSelection();
            var selectedSeries = (OrderSeriesItem)cmbShow.SelectedItem;
            UpdateShowSelection();

            // A default pair has a null Key, meaning no series is highlighted.
            if (_oldSeriesColor.Key != null)
            {
                var unselectedSeries = chrtVolatilityChart.Series.FindByName(_oldSeriesColor.Key.Name);
                if (unselectedSeries != null)
                {
                    unselectedSeries.MarkerStyle = MarkerStyle.Square;
                    unselectedSeries.MarkerSize = 8;
                }
            }

            bool resetOld = true;
            if (chrtVolatilityChart.Series.Count > 0)
            {
                // Looked up by name because the chart may have been rebuilt with new Series
                // objects.
                int selectedSeriesIndex = chrtVolatilityChart.Series.IndexOf(selectedSeries.Name);
                if (selectedSeriesIndex >= 0)
                {
                    var series = chrtVolatilityChart.Series[selectedSeriesIndex];
                    // The changes below are shown in a single redraw.
                    chrtVolatilityChart.Series.SuspendUpdates();
                    // Records which level is highlighted so the next change can restore it; only
                    // Key is read again in this class.
                    _oldSeriesColor = MakePair.Do(selectedSeries, series.Color);
                    series.MarkerStyle = MarkerStyle.Diamond;
                    series.MarkerSize = 14;
                    resetOld = false;
                    // Moving the series to the end of the collection draws it last, on top of the
                    // other lines.
                    if (selectedSeriesIndex != chrtVolatilityChart.Series.Count - 1)
                    {
                        chrtVolatilityChart.Series.Remove(series);
                        chrtVolatilityChart.Series.Add(series);
                    }
                    chrtVolatilityChart.Series.ResumeUpdates();
                }   

            }
            if (resetOld)
            {
                // The selected level has no series, so nothing is recorded for the next switch to
                // restore.
                _oldSeriesColor = new KeyValuePair<OrderSeriesItem, Color>();
            }
        }

        /// <summary>
        /// Handles a mouse press on the chart. On empty space all selected points are deselected.
        /// Ctrl toggles one point, Shift selects a range in one series, and a plain press starts
        /// dragging a point. In each mode, pressing a point of the shown level makes its row the
        /// skew anchor.
        /// </summary>
        private void chrtVolatilityChart_MouseDown(object sender, MouseEventArgs e)
        {
            bool ctrlSelection = false;
            bool shiftSelection = false;
            var result = chrtVolatilityChart.HitTest(e.X, e.Y, ChartElementType.DataPoint);
            // deselect points on blank space
            if (result == null || result.Object == null)
            {
                // Each point's Tag holds the color it had before selection.
                foreach (DataPoint selPoint in _selectedPoints)
                {
                    selPoint.Color = (Color)selPoint.Tag;
                }
            
                _selectedPoints.Clear();
                return;
            }

            // ModifierKeys reads the keys held at the moment of the press.
            if ((ModifierKeys & Keys.Control) == Keys.Control) // Check control
            {
                ctrlSelection = true;
            }

            if ((ModifierKeys & Keys.Shift) == Keys.Shift) // Check SHIFT
            {
                shiftSelection = true;
            }

            if (ctrlSelection)
            {
                // The hit point's index within its series.
                int index = result.PointIndex;
                var point = result.Series.Points[index];
                
                // remove if already in list
                if (_selectedPoints.Contains(point))
                {
                    // Ctrl on a point already selected deselects it and does nothing else.
                    RemoveSelectedPoint(point);
                    return;
                }

                // add to list
                AddSelectedPoint(point);

                // if clicking on same series, set volorder
                if (result.Series.Tag == cmbShow.SelectedItem)
                {
                    // Tag and SelectedItem are the same OrderSeriesItem instance when the chart
                    // was built from the current list; the row is found by its Points list.
                    var volOrder = VolatilityOrders.FirstOrDefault(x => x.Points.Contains(point));
                    SkewOrder = volOrder;
                }
            }
            else if (shiftSelection)
            {
                // Shift selects a range from the anchor point to the pressed point in the same
                // series.
                int index = result.PointIndex;
                var point = result.Series.Points[index];

                if (result.Series.Tag == cmbShow.SelectedItem)
                {
                    var volOrder = VolatilityOrders.FirstOrDefault(x => x.Points.Contains(point));
                    SkewOrder = volOrder;
                }
                
                // no last selected point
                if (_selectedPoints.Count == 0)
                {
                    // With nothing selected the pressed point becomes the first point and the
                    // anchor.
                    AddSelectedPoint(point);
                    _lastSelectedPointIndex = new Tuple<Series, int>(result.Series, result.Series.Points.IndexOf(point));
                    return;
                }

                // last selected point
                IEnumerable<DataPoint> rangePoints = new List<DataPoint>();

                // no previous points in old series
                if (_lastSelectedPointIndex == null)
                {
                    // After a completed range the anchor is null, so the old selection is dropped
                    // and a new one starts at this point.
                    foreach (DataPoint selPoint in _selectedPoints.ToArray())
                    {
                        RemoveSelectedPoint(selPoint);
                    }
                    _selectedPoints.Clear();
                    AddSelectedPoint(point);
                    _lastSelectedPointIndex = new Tuple<Series, int>(result.Series, result.Series.Points.IndexOf(point));
                    return;
                }

                // ignore if different series
                if (_lastSelectedPointIndex.Item1 != result.Series)
                    return;

                // get points
                if (index > _lastSelectedPointIndex.Item2)
                {
                    // For anchor 2 and press at 5, points 3, 4 and 5 are added; the anchor itself
                    // is already selected.
                    rangePoints = result.Series.Points.Where(
                        x => result.Series.Points.IndexOf(x) > _lastSelectedPointIndex.Item2
                            && !(result.Series.Points.IndexOf(x) > index));
                }

                // For anchor 5 and press at 2, points 2, 3 and 4 are added.
                if (index < _lastSelectedPointIndex.Item2)
                {
                    rangePoints = result.Series.Points.Where(
                    x => result.Series.Points.IndexOf(x) < _lastSelectedPointIndex.Item2
                            && !(result.Series.Points.IndexOf(x) < index));
                }

                // add points
                foreach (var rangePoint in rangePoints)
                {
                    // Each added point keeps its current color in Tag and turns DarkGoldenrod.
                    AddSelectedPoint(rangePoint);
                }

                // The range is used up; the next shift press starts afresh.
                _lastSelectedPointIndex = null;
            }
            else
            {
                // else select point that hit test returned
                if (result.Object != null)
                {        
                    // Starts a drag: MouseMove now moves this point until MouseUp clears the
                    // result.
                    _hitTestResult = result;
                    var point = result.Series.Points[result.PointIndex];
                    
                    // if clicking on same series, set volorder
                    if (result.Series.Tag == cmbShow.SelectedItem)
                    {
                        var volOrder = VolatilityOrders.FirstOrDefault(x => x.Points.Contains(point));
                        SkewOrder = volOrder;
                    }
                }
            }  
        }

        /// <summary>
        /// The row skew steps from; setting it updates the button text, for example to Skew from:
        /// plus the row's name, or to the bare prefix for null.
        /// </summary>
        private VolatilityEditOrder SkewOrder
        {
            get { return _skewOrder; }
            set
            {
                _skewOrder = value;

                string label = "Skew from: ";
                if (_skewOrder != null)
                    label += _skewOrder.Name;

                btnSkew.Text = label;
            }
        }

        /// <summary>
        /// Legend item under the mouse; setting it turns the previous item black and shows a hand
        /// cursor while an item is hovered. chrtVolatilityChart_Click uses it to switch the shown
        /// level.
        /// </summary>
        private LegendItem _hoveringLegendItem
        {
            get { return __hoveringLegendItem; }
            set
            {
                if (__hoveringLegendItem == value)
                    return;

                if (__hoveringLegendItem != null)
                    __hoveringLegendItem.Color = Color.Black;
                __hoveringLegendItem = value;

                if (__hoveringLegendItem != null)
                {
                    chrtVolatilityChart.Cursor = System.Windows.Forms.Cursors.Hand;

                }
                else
                {
                    chrtVolatilityChart.Cursor = System.Windows.Forms.Cursors.Default;
                }
            }
        }

        /// <summary>
        /// Turns the chart area's range selection on for both axes over empty space and off over
        /// points, so pressing a point drags it instead of starting a selection.
        /// </summary>
        private bool _isUserSelectionEnabled
        {
            set
            {
                ChartArea chartArea = chrtVolatilityChart.ChartAreas[0];
                chartArea.CursorX.IsUserSelectionEnabled = value;
                chartArea.CursorY.IsUserSelectionEnabled = value;
            }
        }

        /// <summary>
        /// Shows details of the point under the mouse when no drag is active: strategy, series
        /// name, price at the point's order volatility, and volatility as a percentage. Over empty
        /// space the labels are cleared; over a legend item the item is remembered for clicking.
        /// </summary>
        private void MouseMoveNotDraggingPoint(MouseEventArgs e)
        {
            // The first result is the topmost element of the two kinds asked for.
            HitTestResult result = chrtVolatilityChart.HitTest(e.X, e.Y, false,
                ChartElementType.DataPoint, ChartElementType.LegendItem)[0];

            switch (result.ChartElementType)
            {
                case ChartElementType.Nothing:
                    lblStrategy.Text = String.Empty;
                    lblSide.Text = String.Empty;
                    lblPrice.Text = String.Empty;
                    lblVolatility.Text = String.Empty;
                    _hoveringLegendItem = null;
                    _isUserSelectionEnabled = true;
                    return;

                case ChartElementType.DataPoint:
                {
                    _isUserSelectionEnabled = false;
                    // Only level series carry an OrderSeriesItem; the implied volatility series
                    // has none and shows nothing.
                    var series = result.Series.Tag as OrderSeriesItem;
                    if (series == null)
                        return;
                    
                    // Finds the row that owns the hovered point.
                    var volOrder = VolatilityOrders.FirstOrDefault(x => x.Points.Contains((DataPoint)result.Object));
                    if (volOrder == null)
                        return;
                    int index = series.Index;
                    FormulaOrder entry = null;
                    {
                        switch (series.Side)
                        {
                            case Side.Buy:
                                // The level is checked on the original, and the order shown is
                                // taken from the copy.
                                if (volOrder.OriginalStrategy.Bids.Count() > index)
                                {
                                    entry = volOrder.Strategy.Bids.ElementAt(index);
                                }
                                break;
                            case Side.Sell:
                                if (volOrder.OriginalStrategy.Asks.Count() > index)
                                {
                                    entry = volOrder.Strategy.Asks.ElementAt(index);
                                }
                                break;
                        }

                        lblStrategy.Text = volOrder.Strategy.Name;
                        lblSide.Text = series.Name;
                        entry.GKParser.Variables.Volatility.Value = entry.Volatility;
                        if (entry.GKParser.Variables == null || entry.GKParser.Variables.InstrumentList.Primary == null || entry.PriceFunction == null)
                            return;
                        // The price comes from running the order's price function with its
                        // volatility in the parser, formatted with three decimals.
                        lblPrice.Text = entry.GKParser.Variables.InstrumentList.Primary.GetPrice(
                            PriceDecimal.Custom(entry.PriceFunction()), entry.Side).Custom.ToString("0.000");
                        // P3 shows a fraction as a percentage with three decimals, for example
                        // 0.2525 as 25.250 %.
                        lblVolatility.Text = entry.Volatility.ToString("P3");
                    }
                    break;
                }

                case ChartElementType.LegendItem:
                    LegendItem legendItem = (LegendItem)result.Object;
                    // The implied volatility series is not a level; its name starts with neither
                    // Bid nor Ask, so the OrderSeriesItem built on click would throw.
                    if (legendItem.SeriesName == ImpliedVolatilitySeriesName)
                        legendItem = null;
                    _hoveringLegendItem = legendItem;
                    return;
            }

            // Reached after a data point or any other element type, so no legend item stays
            // hovered.
            _hoveringLegendItem = null;
        }

        /// <summary>
        /// Drags a point while _hitTestResult is set. The mouse Y becomes a volatility; a selected
        /// point moves the whole selection through AdjustSelectedPoints, otherwise only this point
        /// is replaced and its order's price recomputed. The order's volatility itself is set later
        /// by tmrUpdater_Tick.
        /// </summary>
        private void chrtVolatilityChart_MouseMove(object sender, MouseEventArgs e)
        {
            if (_hitTestResult == null)
            {
                MouseMoveNotDraggingPoint(e);
                return;
            }

            // Get the new linear values for the axes based on the new mouse position
            double yValue = Math.Min(Math.Max(e.Y, 0), chrtVolatilityChart.Height - 1);
            // The mouse Y is first clamped to 0 through the chart height minus one, so dragging
            // above the chart gives the value at its top edge.
            double newY = _hitTestResult.ChartArea.AxisY.PixelPositionToValue(yValue);

            int index = _hitTestResult.PointIndex;
            // The point under the drag; replaced on every move, so this reads the current one.
            var oldPoint = _hitTestResult.Series.Points[index];

            if (_selectedPoints.Contains(oldPoint))
            {
                AdjustSelectedPoints(newY, oldPoint);
                return;
            }
            // A new point replaces the old one; X stays and only Y changes.
            var newPoint = new DataPoint(oldPoint.XValue, newY);

            var volOrder = VolatilityOrders.FirstOrDefault(
                x => x.Points.Contains(_hitTestResult.Series.Points[index]));
            if (volOrder == null)
                return;

            // Position of the old point in the row's Points, so the new one takes its place there.
            int orderPointIndex = volOrder.Points.IndexOf(_hitTestResult.Series.Points[index]);
            newPoint.AxisLabel = volOrder.OriginalStrategy.Name;
            volOrder.Points[orderPointIndex] = newPoint;
            // Same index in the series, so PointIndex in _hitTestResult stays valid for the next
            // move.
            _hitTestResult.Series.Points[index] = newPoint;

            var series = _hitTestResult.Series.Tag as OrderSeriesItem;
            if (series == null) return;

            // From here index is the level within the strategy, no longer the point index.
            index = series.Index;
            FormulaOrder entry = null;
            switch (series.Side)
            {
                case Side.Buy:
                    if (volOrder.OriginalStrategy.Bids.Count() > index)
                    {
                        entry = volOrder.Strategy.Bids.ElementAt(index);
                    }
                    break;
                case Side.Sell:
                    if (volOrder.OriginalStrategy.Asks.Count() > index)
                    {
                        entry = volOrder.Strategy.Asks.ElementAt(index);
                    }
                    break;
            }

            if (entry != null)
            {
                // Queued so the order's volatility is written on the next timer tick.
                _changedOrders.Add(
                    new Tuple<VolatilityEditOrder, FormulaOrder, double>(volOrder, entry, newY));
                // The parser gets the new value at once so the price shown follows the drag.
                entry.GKParser.Variables.Volatility.Value = newY;
                if (entry.PriceFunction == null || entry.GKParser.Variables.InstrumentList.Primary == null)
                    return;
                double price = (double)entry.GKParser.Variables.InstrumentList.Primary.GetPrice(
                    PriceDecimal.Custom(entry.PriceFunction()), entry.Side).Custom;
                lblPrice.Text = price.ToString("0.000");
                // The grid's theo changes only when the dragged level is the one the row shows.
                if (volOrder.Order == entry)
                    volOrder.TheoPrice = price;
            }
            // For example a drag to 0.231 shows 23.100 %.
            lblVolatility.Text = newY.ToString("P3");
        }

        /// <summary>
        /// Moves every selected point by the same amount as the dragged point. If the hit point
        /// goes from 0.20 to 0.23, a selected point at 0.25 goes to 0.28. Each moved point is
        /// replaced in its row's Points, in every series holding it and in _selectedPoints, and a
        /// change is queued for its order.
        /// </summary>
        private void AdjustSelectedPoints(double y, DataPoint hitPoint)
        {
            // Works on a copy because entries of _selectedPoints are replaced in the loop; Key is
            // the entry's position in that list.
            foreach (var pair in _selectedPoints.ToArray().Select((x, i) => MakePair.Do(i, x)))
            {
                // grab index, selected point
                int index = pair.Key;
                var selPoint = pair.Value;
                // adjust y coordinate as well
                double oldYValue = selPoint.YValues[0];
                // Offset of this point from the dragged one, kept so the selection moves as a
                // block.
                double diff = oldYValue - hitPoint.YValues[0];
                double newY = y + diff;
                // the point actually being dragged goes exactly to the new value
                if (selPoint.Equals(hitPoint))
                    newY = y;
                // create new point
                var newPoint = new DataPoint(selPoint.XValue, newY)
                {
                    Color = Color.DarkGoldenrod
                };
                // look up vol order
                var volOrder = VolatilityOrders.FirstOrDefault(
                    x => x.Points.Contains(selPoint));
                if (volOrder == null)
                    return;
                // From here index is reused for positions in the row, the series and the level.
                index = volOrder.Points.IndexOf(selPoint);

                // maintain label
                newPoint.AxisLabel = volOrder.OriginalStrategy.Name;
                // replace in volorder
                volOrder.Points[index] = newPoint;

                // replace in all series where old point exists
                foreach (var series in chrtVolatilityChart.Series)
                {
                    // A point may be in several series; each one holding it gets the new point at
                    // the same position.
                    index = series.Points.IndexOf(selPoint);
                    if (index == -1)
                        continue;

                    series.Points[index] = newPoint;

                    var selSeries = series.Tag as OrderSeriesItem;
                    if (selSeries == null) continue;

                    // Level of this series, used to pick the copy's order.
                    index = selSeries.Index;
                    FormulaOrder entry = null;
                    switch (selSeries.Side)
                    {
                        case Side.Buy:
                            if (volOrder.OriginalStrategy.Bids.Count() > index)
                            {
                                entry = volOrder.Strategy.Bids.ElementAt(index);
                            }
                            break;
                        case Side.Sell:
                            if (volOrder.OriginalStrategy.Asks.Count() > index)
                            {
                                entry = volOrder.Strategy.Asks.ElementAt(index);
                            }
                            break;
                    }
                    if (entry != null)
                    {
                        // Queued like a single drag; tmrUpdater_Tick writes the volatility.
                        _changedOrders.Add(new Tuple<VolatilityEditOrder, FormulaOrder, double>(volOrder, entry, newY));
                        entry.GKParser.Variables.Volatility.Value = newY;
                        if (entry.PriceFunction == null)
                            continue;
                        // No price is computed without a primary instrument or for a disabled
                        // order.
                        if (entry.GKParser.Variables.InstrumentList.Primary == null || !entry.Enabled)
                            continue;
                        double price = (double)entry.GKParser.Variables.InstrumentList.Primary.GetPrice(
                            PriceDecimal.Custom(entry.PriceFunction()), entry.Side).Custom;
                        lblPrice.Text = price.ToString("0.000");
                        if (volOrder.Order == entry)
                            volOrder.TheoPrice = price;
                    }
                    // Shows the last moved point's volatility.
                    lblVolatility.Text = newY.ToString("P3");
                }
                // The selection now refers to the new point, so later moves and deselection find
                // it.
                _selectedPoints[pair.Key] = newPoint;
                // Carries the pre-selection color so deselecting restores it instead of
                // DarkGoldenrod.
                newPoint.Tag = selPoint.Tag;
            }
        }

        /// <summary>
        /// Applies queued drag edits every tick. A change to the order a row shows goes through
        /// VolatilityPercent, so 0.2525 is set as 25.25 and the grid cell updates; the Volatility
        /// setter then writes the order. Any other order of the copy gets its volatility directly.
        /// </summary>
        private void tmrUpdater_Tick(object sender, EventArgs e)
        {
            foreach (var oneFromTheCorner in _changedOrders)
            {
                // if property applies to order on the grid view, update through the vol edit order
                if (oneFromTheCorner.Item1.Order == oneFromTheCorner.Item2) // vol edit order == changed order
                {
                    oneFromTheCorner.Item1.VolatilityPercent = oneFromTheCorner.Item3 * 100;
                }
                // otherwise set the order's volatility directly
                else
                {
                    oneFromTheCorner.Item2.Volatility = oneFromTheCorner.Item3;
                }
            }
            // All queued edits are applied, so the queue starts empty for the next tick.
            _changedOrders.Clear();
        }

        /// <summary>
        /// Ends a drag and refits the axes to the moved points.
        /// </summary>
        private void chrtVolatilityChart_MouseUp(object sender, MouseEventArgs e)
        {
            _hitTestResult = null;
            chrtVolatilityChart.ResetAutoValues();
        }
        #endregion

        #region DataGridView Events

        /// <summary>
        /// Keeps the designer's fixed columns when the data source changes.
        /// </summary>
        private void dgvStrategies_DataSourceChanged(object sender, EventArgs e)
		{
			dgvStrategies.AutoGenerateColumns = false;
		}

        /// <summary>
        /// Redraws the shown series from the rows' volatilities after a cell edit.
        /// </summary>
        private void dgvStrategies_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            UpdateChart();
        }

        /// <summary>
        /// Colors the theo cell by comparing theo with market. A buy with theo at or above market,
        /// or with no market, is white on blue, for example theo 1.25 against market 1.20;
        /// otherwise blue on white. A sell is white on red when theo is at or below market, and red
        /// on white otherwise.
        /// </summary>
        private void dgvStrategies_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e.ColumnIndex != theoPriceDataGridViewTextBoxColumn.Index)
                return;

            // The row's bound object holds the theo and market prices.
            var order = (VolatilityEditOrder)dgvStrategies.Rows[e.RowIndex].DataBoundItem;
            // no theo found
            if (!order.TheoPrice.HasValue)
            {
                e.Value = String.Empty;
                return;
            }

            var theo = order.TheoPrice;
            var market = order.MarketPrice;

            // Buy and sell invert the comparison.
            if (order.Order.Side == Side.Buy)
            {
                // white on blue for good buys
                if (market == null || theo >= market)
                {
                    e.CellStyle.ForeColor = Color.White;
                    e.CellStyle.BackColor = Color.Blue;
                }
                // blue on white for bad buys
                else
                {
                    e.CellStyle.ForeColor = Color.Blue;
                    e.CellStyle.BackColor = Color.White;
                }
            }
            else
            {
                // white on red for good sells
                if (market == null || theo <= market)
                {
                    e.CellStyle.ForeColor = Color.White;
                    e.CellStyle.BackColor = Color.Red;
                }
                // red on white for bad sells
                else
                {
                    e.CellStyle.ForeColor = Color.Red;
                    e.CellStyle.BackColor = Color.White;
                }
            }
        }

        /// <summary>
        /// In the volatility column, text that does not parse as a double cancels validation and
        /// keeps the cell in edit; other columns pass.
        /// </summary>
        private void dgvStrategies_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            if (e.ColumnIndex != volatilityPercentDataGridViewTextBoxColumn.Index)
                return;

            double value;
            if (!double.TryParse((string)e.FormattedValue, out value))
                e.Cancel = true; // insta-reject garbage input
        }

        /// <summary>
        /// A header click sorts the rows, and rebuilding the chart makes its points follow the new
        /// row order.
        /// </summary>
        private void dgvStrategies_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            ReinitializeChart();
        }

        /// <summary>
        /// Rebuilds all series like InitializeChart, but always clears first and reads volatilities
        /// from the copies, so uncommitted edits stay visible. A level gets a point only when both
        /// the original and the copy have it.
        /// </summary>
        private void ReinitializeChart()
        {
            int askIndex = 0;
            int bidIndex = 0;

            // Clearing also removes the implied volatility series, which is added back below when
            // its box is ticked.
            chrtVolatilityChart.Series.Clear();
                
            foreach (OrderSeriesItem orderSeries in (IEnumerable<OrderSeriesItem>)cmbShow.DataSource)
            {
                var series = new Series(orderSeries.Name) { Tag = orderSeries };
                chrtVolatilityChart.Series.Add(series);
                series.ChartType = SeriesChartType.Line;
                series.MarkerSize = 8;
                series.MarkerStyle = MarkerStyle.Square;

                int index = orderSeries.Index;
                var side = orderSeries.Side;

                switch (orderSeries.Side)
                {
                    case Side.Sell:
                        series.Color = _askColors[askIndex++];
                        if (askIndex >= _askColors.Length)
                            askIndex = 0;
                        break;
                    case Side.Buy:
                        series.Color = _bidColors[bidIndex++];
                        if (bidIndex >= _bidColors.Length)
                            bidIndex = 0;
                        break;
                }

                foreach (VolatilityEditOrder order in VolatilityOrders)
                {
                    DataPoint point = null;

                    switch (side)
                    {
                        case Side.Sell:
                            if (order.OriginalStrategy.Asks.Count() > index && order.Strategy.Asks.Count() > index)
                            {
                                point = new DataPoint(0, order.Strategy.Asks.ElementAt(index).Volatility)
                                {
                                    AxisLabel = order.OriginalStrategy.Name
                                };
                            }
                            break;
                        case Side.Buy:
                            if (order.OriginalStrategy.Bids.Count() > index && order.Strategy.Bids.Count() > index)
                            {
                                point = new DataPoint(0, order.Strategy.Bids.ElementAt(index).Volatility)
                                {
                                    AxisLabel = order.OriginalStrategy.Name
                                };
                            }
                            break;
                    }
                    if (point != null)
                    {
                        series.Points.Add(point);
                        order.Points.Add(point);
                    }
                    else
                    {
                        series.Points.Add(CreateEmptyDataPoint);
                    }
                }
            }

            // Puts back the implied volatility series that the clear removed.
            if (chkImpliedVol.Checked)
            {
                ShowImpliedVolatility = true;
            }

            // Redraws the chart with the rebuilt series.
            chrtVolatilityChart.Update();
        }

        /// <summary>
        /// With KeyPreview on, Up and Down nudge the selection while cmbDummy holds focus. The
        /// first selected point is the reference: one Up moves it from 0.2000 to 0.2025 at the
        /// default step, and the rest move with it.
        /// </summary>
        private void VolatilityEditForm_KeyDown(object sender, KeyEventArgs e)
        {
            if ((e.KeyCode == Keys.Up || e.KeyCode == Keys.Down) && cmbDummy.Focused && _selectedPoints.Count > 0)
            {
                var oldPoint = _selectedPoints[0];
                double yVal = e.KeyCode == Keys.Up ? oldPoint.YValues[0] + _arrowKeyIncrementSize : oldPoint.YValues[0] - _arrowKeyIncrementSize;
                AdjustSelectedPoints(yVal, oldPoint);
                chrtVolatilityChart.ResetAutoValues();
            }
        }

        /// <summary>
        /// A click on a legend item selects its level by parsing the series name; the item found is
        /// equal to the list's item by side and index. Any other click gives cmbDummy focus so
        /// arrow keys work.
        /// </summary>
        private void chrtVolatilityChart_Click(object sender, EventArgs e)
        {
            if (_hoveringLegendItem != null)
            {
                cmbShow.SelectedItem = new OrderSeriesItem(_hoveringLegendItem.SeriesName);
                return;
            }
            cmbDummy.Focus();
        }

        /// <summary>
        /// Selects a chart point: its color goes into Tag and it turns DarkGoldenrod.
        /// </summary>
        private void AddSelectedPoint(DataPoint point)
        {
            _selectedPoints.Add(point);
            point.Tag = point.Color;
            point.Color = Color.DarkGoldenrod;
        }

        /// <summary>
        /// Selects a point for a grid row, in the same way as AddSelectedPoint.
        /// </summary>
        private void AddSelectedPointFromGridView(DataPoint point)
        {
            _selectedPoints.Add(point);
            point.Tag = point.Color;
            point.Color = Color.DarkGoldenrod;
        }

        /// <summary>
        /// Deselects a point and restores the color kept in its Tag, which must have been set when
        /// it was selected.
        /// </summary>
        private void RemoveSelectedPoint(DataPoint point)
        {
            _selectedPoints.Remove(point);
            point.Color = (Color)point.Tag;
        }

        /// <summary>
        /// A click on a volatility cell opens the numeric overlay on that cell, loaded with the
        /// row's volatility percentage. Header clicks, other columns and rows with no order at the
        /// shown level are ignored.
        /// </summary>
        private void dgvStrategies_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            var colIndex = e.ColumnIndex;
            int rowIndex = e.RowIndex;

            if (colIndex != volatilityPercentDataGridViewTextBoxColumn.Index || rowIndex == -1)
                return;
            var row = dgvStrategies.Rows[rowIndex];
            var volOrder = (VolatilityEditOrder)row.DataBoundItem;
            // A row with no order at the shown index has no volatility to edit.
            if (volOrder.Order == null)
                return;

            // Recorded so the scroll handler can keep the overlay on this cell.
            _currentRowIndex = rowIndex;
            _currentColumnIndex = colIndex;
            var cell = row.Cells[colIndex];
            
            // Gives an empty rectangle when the cell is not shown, which hides the overlay.
            var displayRect = dgvStrategies.GetCellDisplayRectangle(colIndex, rowIndex, true);
            // this gets the location of the data cell relative to the form, then spits it out in client coordinates
            var screenPoint = displayRect.Location + new Size(dgvStrategies.Location);

            // The overlay and the grid share a parent panel, so adding the grid's location turns
            // cell coordinates into overlay coordinates.
            nudVolEdit.Visible = !displayRect.IsEmpty;

            nudVolEdit.Location = screenPoint;
            nudVolEdit.BringToFront();
            nudVolEdit.Focus();
            nudVolEdit.Width = cell.Size.Width;
            // The row has an Order, so Volatility and its percentage have values; the overlay
            // accepts -1000 to 1000.
            nudVolEdit.Value = (decimal)volOrder.VolatilityPercent.Value;
            // Selecting the whole text lets typing replace the value.
            nudVolEdit.Select(0, nudVolEdit.Text.Length);
            _volEditingCell = cell;
        }

        /// <summary>
        /// Enter writes the overlay value into the row, recomputes its theo, redraws the shown
        /// series, and moves the overlay to the next row. It closes instead at the last row or at a
        /// row with no order at the shown level.
        /// </summary>
        private void nudVolEdit_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Return)
                return;

            var cell = _volEditingCell;
            var volOrder = (VolatilityEditOrder)cell.OwningRow.DataBoundItem;
            volOrder.VolatilityPercent = (double)nudVolEdit.Value;
            // evaluate theo
            if (volOrder.Order == null || volOrder.Order.GKParser.Variables.InstrumentList == null || volOrder.Order.GKParser.Variables.InstrumentList.Primary == null || volOrder.PriceFunction == null)
                return;
            // The overlay holds a percentage: 25.25 becomes 0.2525 in the parser.
            volOrder.Order.GKParser.Variables.Volatility.Value = (double)nudVolEdit.Value * 0.01;
            volOrder.TheoPrice = (double)volOrder.OriginalStrategy.Instruments.Primary.GetPrice(
                PriceDecimal.Custom(volOrder.PriceFunction()), volOrder.Order.Side).Custom;
            UpdateChart();
            int row = cell.RowIndex + 1;
            // The editor stops at the last row, and at a row with no order at the shown index.
            if (row >= dgvStrategies.RowCount || ((VolatilityEditOrder)dgvStrategies.Rows[row].DataBoundItem).Order == null)
            {
                _currentRowIndex = -1;
                nudVolEdit.Visible = false;
                return;
            }
            // Moves the grid's current cell to match the overlay's new row.
            dgvStrategies.CurrentCell = dgvStrategies[cell.ColumnIndex, row];
            cell = dgvStrategies.CurrentCell;
            volOrder = (VolatilityEditOrder)cell.OwningRow.DataBoundItem;

            _currentRowIndex = row;
            var displayRect = dgvStrategies.GetCellDisplayRectangle(cell.ColumnIndex, row, true);
            var screenPoint = displayRect.Location + new Size(dgvStrategies.Location);

            nudVolEdit.Visible = !displayRect.IsEmpty;

            nudVolEdit.Location = screenPoint;
            nudVolEdit.BringToFront();
            nudVolEdit.Focus();
            nudVolEdit.Width = cell.Size.Width;
            nudVolEdit.Value = (decimal)volOrder.VolatilityPercent.Value;
            nudVolEdit.Select(0, nudVolEdit.Text.Length);
            _volEditingCell = cell; // follow dgv current cell, updating each press
        }

        /// <summary>
        /// Leaving the overlay writes its value into the row, closes the overlay and recomputes the
        /// row's theo.
        /// </summary>
        private void nudVolEdit_Leave(object sender, EventArgs e)
        {
            var cell = _volEditingCell;
            var volOrder = (VolatilityEditOrder)cell.OwningRow.DataBoundItem;
            if (nudVolEdit == null || volOrder == null)
                return;
            // Written before the price checks, so the value is kept even when no theo can be
            // computed.
            volOrder.VolatilityPercent = (double)nudVolEdit.Value;
            _currentRowIndex = -1;
            nudVolEdit.Visible = false;
            // evaluate theo
            if (volOrder.Order == null || volOrder.Order.GKParser.Variables.InstrumentList == null || volOrder.Order.GKParser.Variables.InstrumentList.Primary == null || volOrder.PriceFunction == null)
                return;
            volOrder.Order.GKParser.Variables.Volatility.Value = (double)nudVolEdit.Value * 0.01;
            volOrder.TheoPrice = (double)volOrder.OriginalStrategy.Instruments.Primary.GetPrice(
                PriceDecimal.Custom(volOrder.PriceFunction()), volOrder.Order.Side).Custom;
            UpdateChart();
        }

        /// <summary>
        /// Writes the value last entered in the numeric editing control into the row of the cell
        /// being edited.
        /// </summary>
        private void dgvStrategies_DataMemberChanged(object sender, EventArgs e)
        {
            int rowIndex = ((DataGridViewNumericUpDownEditingControl)dgvStrategies.EditingControl).EditingControlRowIndex;
            var volOrder = (VolatilityEditOrder)dgvStrategies.Rows[rowIndex].DataBoundItem;
            volOrder.VolatilityPercent = (double)DataGridViewNumericUpDownEditingControl.LastEditedValue;
        }

        /// <summary>
        /// Keeps the overlay editor on its cell while the grid scrolls, and hides it when the cell
        /// leaves view. With no cell being edited it stays hidden.
        /// </summary>
        private void dgvStrategies_Scroll(object sender, ScrollEventArgs e)
        {
            if (_currentRowIndex == -1)
                return;
            // Passing false returns the whole cell rectangle even when the cell is partly clipped.
            var displayRect = dgvStrategies.GetCellDisplayRectangle(_currentColumnIndex, _currentRowIndex, false);
            var screenPoint = displayRect.Location + new Size(dgvStrategies.Location);
            nudVolEdit.Visible = !displayRect.IsEmpty;
            nudVolEdit.Location = screenPoint;
        }

        /// <summary>
        /// Mirrors the grid selection on the chart: the previous chart selection is cleared, the
        /// first selected row becomes the skew anchor, and each selected row's point in the shown
        /// series is selected.
        /// </summary>
        private void dgvStrategies_SelectionChanged(object sender, EventArgs e)
        {
            // Mono selects the first row while the grid is bound, before the series list exists.
            if (_suppressDgvSelectionChanged || cmbShow.SelectedItem == null)
                return;

            Series series = chrtVolatilityChart.Series.FindByName(((OrderSeriesItem)cmbShow.SelectedItem).Name);
            if (series == null)
                return;

            foreach (DataPoint point in _selectedPoints.ToArray())
            {
                RemoveSelectedPoint(point);
            }

            // The first selected row is the one skew steps from.
            if (dgvStrategies.SelectedRows.Count >= 1)
                SkewOrder = (VolatilityEditOrder)dgvStrategies.SelectedRows[0].DataBoundItem;

            foreach (DataGridViewRow row in dgvStrategies.SelectedRows)
            {
                var volOrder = (VolatilityEditOrder)row.DataBoundItem;
                // A row has points in several series; only those in the shown series are selected.
                foreach (DataPoint point in volOrder.Points)
                {
                    if (series.Points.Contains(point))
                        AddSelectedPointFromGridView(point);
                }
            }
        }

        /// <summary>
        /// Level highlighted in the chart, paired with its color at that time; a null Key means
        /// nothing is highlighted.
        /// </summary>
        private KeyValuePair<OrderSeriesItem, Color> _oldSeriesColor;
        #endregion

        #region Implied Volatility
        // Showing implied vol follows the check box; syncing to implied vol is independent and happens on a button click.
        private void chkImpliedVol_CheckedChanged(object sender, EventArgs e)
        {
            // If any copy reports its instrument unavailable, the box is unchecked and the method
            // returns, leaving btnSync and the series as they were.
            foreach (var strat in Strategies)
            {
                if (strat.InstrumentAvailability == false)
                {
                    chkImpliedVol.Checked = false;
                    return;
                }
            }
            bool isChecked = chkImpliedVol.Checked;
            // Sync to implied volatility is offered only while implied volatility is shown.
            btnSync.Enabled = isChecked;
            ShowImpliedVolatility = isChecked;
        }

        /// <summary>
        /// True adds a new implied volatility series filled from the current instruments, false
        /// removes it; the value is also stored and read back by the getter.
        /// </summary>
        public bool ShowImpliedVolatility
        {
            get
            {
                return _showImpliedVolatility;
            }
            set
            {
                _showImpliedVolatility = value;
                if (!_showImpliedVolatility)
                {
                    var series = chrtVolatilityChart.Series.FindByName(ImpliedVolatilitySeriesName);
                    if (series != null)
                    {
                        chrtVolatilityChart.Series.Remove(series);
                    }
                    return;
                }
                // Orange square markers on a line mark the implied values among the level series.
                var impVolSeries = new Series(ImpliedVolatilitySeriesName)
                {
                    MarkerColor = Color.Orange,
                    ChartType = SeriesChartType.Line,
                    MarkerSize = 6,
                    MarkerStyle = MarkerStyle.Square
                };
                UpdateImpVolSeries(impVolSeries);
                // Inserted first so it is drawn beneath the level series.
                chrtVolatilityChart.Series.Insert(0, impVolSeries);
            }
        }
        /// <summary>
        /// Series name of the implied volatility line; the legend hover check uses it to keep this
        /// line unclickable.
        /// </summary>
        private const string ImpliedVolatilitySeriesName = "ImpVol";

        /// <summary>
        /// Refills the series with one point per row in row order, so each implied value lines up
        /// with its strategy. A primary instrument that computes greeks gets a Black-Scholes
        /// implied volatility; any other gets a placeholder. Updates are suspended in a try so the
        /// series resumes even if a calculation throws.
        /// </summary>
        public void UpdateImpVolSeries(Series series)
        {
            var points = series.Points;
            points.SuspendUpdates();
            try
            {
                points.Clear();
                foreach (var strategy in VolatilityOrders.Select(v => v.OriginalStrategy))
                {
                    var gIns = strategy.Instruments.Primary as IInstrumentGreek;
                    DataPoint point;
                    if (gIns != null)
                    {
                        gIns.UpdateImpliedVol(GreekModel.BlackScholes);
                        point = new DataPoint(0, gIns.ImpliedVolatility);
                    }
                    else
                        point = CreateEmptyDataPoint;
                    points.Add(point);
                }
            }
            finally
            {
                points.ResumeUpdates();
            }
        }

        /// <summary>
        /// Refreshes the implied line only while it is on the chart.
        /// </summary>
        private void UpdateImpliedVols()
        {
            var series = chrtVolatilityChart.Series.FindByName(ImpliedVolatilitySeriesName);
            if (series != null)
                UpdateImpVolSeries(series);
        }

        /// <summary>
        /// Runs every second; refreshes only while the box is ticked.
        /// </summary>
        private void Greek_TimerTick(object sender, EventArgs e)
        {
            if (chkImpliedVol.Checked)
                UpdateImpliedVols();
        }

        /// <summary>
        /// Sets each selected row's volatility to its instrument's implied volatility plus the
        /// offset in percentage points, for example 0.22 plus 1.5 gives 0.235. A NaN implied
        /// volatility gives 0, and rows without a greek instrument are skipped.
        /// </summary>
        private void btnSync_Click(object sender, EventArgs e)
        {
            double offset = (double)nudOffset.Value;
            foreach (DataGridViewRow row in dgvStrategies.SelectedRows)
            {
                var volOrder = (VolatilityEditOrder)row.DataBoundItem;
                if (volOrder == null)
                    continue;
                var gIns = volOrder.OriginalStrategy.Instruments.Primary as IInstrumentGreek;
                if (gIns == null)
                    continue;
                if (RealHelper.IsNaN(gIns.ImpliedVolatility))
                    volOrder.Volatility = 0d;
                else
                    volOrder.Volatility = gIns.ImpliedVolatility + offset / 100d;
            }
            // Redraws the shown series, then reloads each row from its order so theo prices follow
            // the new volatilities.
            UpdateChart();
            UpdateShowSelection();
        }

        /// <summary>
        /// Returns a new empty point on every read; placeholders keep series positions aligned and
        /// belong to no row.
        /// </summary>
        private static DataPoint CreateEmptyDataPoint
        {
            get
            {
                var point = new DataPoint();
                point.IsEmpty = true;
                return point;
            }
        }
        #endregion

        #region Skew

        /// <summary>
        /// Sets volatilities outward from the skew row in grid order; the skew row itself does not
        /// change. Rows above step by down and rows below by up, each in percentage points. With
        /// 0.20 and a down step of 0.5, the rows above get 0.205, 0.210, 0.215; when exponential,
        /// 0.205, 0.210, 0.220, 0.235, because the step grows by one each row.
        /// </summary>
        private void btnSkew_Click(object sender, EventArgs e)
        {
            if (SkewOrder == null)
                return;

            double up = (double)nudUp.Value;
            double down = (double)nudDown.Value;
            // The first row away from the skew row is already one step off.
            double volatility = SkewOrder.Volatility.Value + down / 100d;
            // Position in the bound list, which follows the grid's current sort.
            int skewIndex = VolatilityOrders.IndexOf(SkewOrder);
            bool exponential = chkExponential.Checked;

            // strategies before the skew order go by the down step
            int step = 1;
            // The skew row at the top has no rows above it.
            if (skewIndex > 0)
            {
                for (int i = skewIndex - 1; i >= 0; i--)
                {
                    VolatilityOrders[i].Volatility = volatility;
                    if (!exponential)
                        volatility += down / 100d;
                    else
                        volatility += down / 100d * step;
                    // Counts rows moved away, used only for the exponential step.
                    step++;
                }
            }

            // strategies after the skew order go by the up step
            volatility = SkewOrder.Volatility.Value + up / 100d;
            step = 1;
            // The skew row at the bottom has no rows below it.
            if (skewIndex < VolatilityOrders.Count - 1)
            {
                for (int i = skewIndex + 1; i < VolatilityOrders.Count; i++)
                {
                    VolatilityOrders[i].Volatility = volatility;
                    if (!exponential)
                        volatility += up / 100d;
                    else
                        volatility += up / 100d * step;
                    step++;
                }
            }

            // Redraws and reloads prices after the skew.
            UpdateChart();
            UpdateShowSelection();
        }
        #endregion

        #region Nudge Increment

        /// <summary>
        /// Applies one step to all four numeric inputs and to the arrow keys, where 0.25 becomes
        /// 0.0025 because the keys move a fraction rather than a percentage. The owner keeps the
        /// value for the next time the form opens.
        /// </summary>
        public decimal NudgeIncrement
        {
            get { return _nudgeIncrement; }
            set
            {
                _nudgeIncrement = value;
                nudDown.Increment = _nudgeIncrement;
                nudUp.Increment = _nudgeIncrement;
                nudOffset.Increment = _nudgeIncrement;
                nudVolEdit.Increment = _nudgeIncrement;
                _arrowKeyIncrementSize = (double)_nudgeIncrement / 100d;
                _owner.VolatilityNudgeIncrement = _nudgeIncrement;
            }
        }

        /// <summary>
        /// Any change in the increment box goes through NudgeIncrement.
        /// </summary>
        private void nudNudgeIncrement_ValueChanged(object sender, EventArgs e)
        {
            NudgeIncrement = nudNudgeIncrement.Value;
        }
        #endregion

        #region Closing

        /// <summary>
        /// Detaches from the timer and the owner's list so a closed form stops reacting to strategy
        /// changes.
        /// </summary>
        private void VolatilityEditForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            _greekTimer.Tick -= Greek_TimerTick;
            OriginalStrategies.ListChanged -= OriginalStrategies_ListChanged;
            OriginalStrategies.BeforeRemove -= OriginalStrategies_BeforeRemove;
        }
        #endregion

        #region Nested Types

        /// <summary>
        /// One grid row: the original strategy, its copy, and the copy's order at the shown level.
        /// Volatility is kept as a fraction and shown as a percentage, and each change goes into
        /// the order. Points holds the row's chart points across all series. Property changes are
        /// raised for the grid's binding.
        /// </summary>
        public class VolatilityEditOrder : INotifyPropertyChanged
        {
            /// <summary>
            /// Names raised in PropertyChanged; VolatiliyPropertyName and
            /// VolatiliyPercentPropertyName are raised together by the Volatility setter.
            /// </summary>
            public const string NamePropertyName = "Name";
            public const string VolatiliyPropertyName = "Volatility";
            public const string VolatiliyPercentPropertyName = "VolatilityPercent";
            public const string TheoPricePropertyName = "TheoPrice";
            public const string MarketPricePropertyName = "MarketPrice";

            private FormulaOrder _order;
            private string _name;
            private double? _volatility;
            private double? _theoPrice;
            private double? _marketPrice;

            public VolatilityEditOrder(FormulaStrategy originalStrategy, FormulaStrategy strategy, string name)
            {
                OriginalStrategy = originalStrategy;
                Strategy = strategy;
                Name = name;
                Points = new List<DataPoint>();
            }

            /// <summary>
            /// One point per series in which the row's strategy has that level; placeholders are
            /// never added here.
            /// </summary>
            public List<DataPoint> Points { get; set; }
            public FormulaStrategy OriginalStrategy { get; set; }
            public FormulaStrategy Strategy { get; set; }
            /// <summary>
            /// Taken from Order; running it after the volatility is put into the order's parser
            /// gives the theo price.
            /// </summary>
            public Func<double> PriceFunction { get; set; }

            /// <summary>
            /// Null clears volatility, price function and theo but keeps the market price.
            /// Otherwise the row loads the order's volatility and price function, puts the
            /// volatility into the parser, and computes theo and market from the original's primary
            /// instrument when that instrument and the function exist.
            /// </summary>
            public FormulaOrder Order
            {
                get { return _order; }
                set
                {
                    _order = value;
                    if (_order == null)
                    {
                        Volatility = null;
                        PriceFunction = null;
                        TheoPrice = null;
                        return;
                    }

                    // Goes through VolatilityPercent, so the row raises both volatility
                    // notifications; 0.25 becomes 25 and then 0.25 again.
                    VolatilityPercent = _order.Volatility * 100;
                    PriceFunction = _order.PriceFunction;
                    // The parser gets the row's volatility before PriceFunction runs below.
                    _order.GKParser.Variables.Volatility.Value = Volatility.Value;

                    // Without an instrument list, primary instrument or function no theo exists,
                    // and the market price is not refreshed.
                    if (_order.GKParser.Variables.InstrumentList == null || _order.GKParser.Variables.InstrumentList.Primary == null || PriceFunction == null)
                    {
                        TheoPrice = null;
                        return;
                    }

                    var instrument = OriginalStrategy.Instruments.Primary;
                    TheoPrice = (double)instrument.GetPrice(PriceDecimal.Custom(PriceFunction()), _order.Side).Custom;
                    MarketPrice = (double)(_order.Side == Side.Buy
                                               ? instrument.MergedBid
                                               : instrument.MergedAsk).Custom;
                }
            }

            public string Name
            {
                get { return _name; }
                set
                {
                    // Equal names raise nothing.
                    if (_name == value)
                        return;
                    _name = value;
                    OnPropertyChanged(NamePropertyName);
                }
            }

            /// <summary>
            /// Setting a new value also sets the volatility of the copy's order when one is shown,
            /// and raises both the fraction and the percentage names so each bound column
            /// refreshes.
            /// </summary>
            public double? Volatility
            {
                get { return _volatility; }
                set
                {
                    if (_volatility == value)
                        return;
                    _volatility = value;
                    if (Order != null)
                        Order.Volatility = _volatility.Value;
                    OnPropertyChanged(VolatiliyPropertyName);
                    OnPropertyChanged(VolatiliyPercentPropertyName);
                }
            }

            /// <summary>
            /// Percentage view of Volatility for the grid: 0.2525 reads as 25.25, and 25.25 written
            /// back stores 0.2525; null stays null.
            /// </summary>
            public double? VolatilityPercent
            {
                get { return Volatility.HasValue ? Volatility.Value * 100 : (double?)null; }
                set { Volatility = value.HasValue ? value.Value * 0.01 : (double?)null; }
            }

            public double? TheoPrice
            {
                get { return _theoPrice; }
                set
                {
                    if (_theoPrice == value)
                        return;
                    // NaN is stored as null, which the theo cell shows as blank.
                    if (value.HasValue && RealHelper.IsNaN(value.Value))
                        value = null;
                    _theoPrice = value;
                    OnPropertyChanged(TheoPricePropertyName);
                }
            }

            public double? MarketPrice
            {
                get { return _marketPrice; }
                set
                {
                    if (_marketPrice == value)
                        return;
                    // NaN is stored as null, which the theo coloring treats as no market.
                    if (value.HasValue && RealHelper.IsNaN(value.Value))
                        value = null;
                    _marketPrice = value;
                    OnPropertyChanged(MarketPricePropertyName);
                }
            }

            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Raises PropertyChanged with the given name when a handler is attached.
            /// </summary>
            protected void OnPropertyChanged(string propertyName)
            {
                var handler = PropertyChanged;
                if (handler != null)
                    handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Names one level of bids or asks, such as Bid0 or Ask2. Equality compares only side and
        /// level, so an item parsed from a series name equals the list's item; the name is used as
        /// the chart series name and as the combo box text.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
        private class OrderSeriesItem : IEquatable<OrderSeriesItem>
        {
            private const string BidPrefix = "Bid";
            private const string AskPrefix = "Ask";

            private readonly Side _side;
            private readonly int _index;
            private readonly string _name;

            /// <summary>
            /// Builds the name from side and index; other sides throw, and a negative index throws
            /// after the name is built.
            /// </summary>
            public OrderSeriesItem(Side side, int index)
            {
                _side = side;
                _index = index;
                switch (side)
                {
                    case Side.Sell:
                        _name = AskPrefix + index;
                        break;
                    case Side.Buy:
                        _name = BidPrefix + index;
                        break;
                    default:
                        throw new ArgumentOutOfRangeException("side");
                }
                if (index < 0)
                    throw new ArgumentOutOfRangeException("index");
            }

            /// <summary>
            /// Parses a series name: Ask3 gives Sell and 3. A name without the Bid or Ask prefix,
            /// or with a non-numeric rest such as a bare Bid, throws FormatException.
            /// </summary>
            public OrderSeriesItem(string name)
            {
                if (name == null)
                    throw new ArgumentNullException("name");

                string indexText;
                if (name.StartsWith(BidPrefix))
                {
                    _side = Side.Buy;
                    indexText = name.Substring(BidPrefix.Length);
                }
                else if (name.StartsWith(AskPrefix))
                {
                    _side = Side.Sell;
                    indexText = name.Substring(AskPrefix.Length);
                }
                else
                {
                    indexText = null;
                }

                if (indexText == null || !int.TryParse(indexText, out _index))
                    throw new FormatException("name does not represent a valid OrderSeriesItem");
                _name = name;
            }

            /// <summary>
            /// Any object that is not an OrderSeriesItem is unequal.
            /// </summary>
            public override bool Equals(object obj)
            {
                var other = obj as OrderSeriesItem;
                return other != null && Equals(other);
            }

            /// <summary>
            /// Hashes side and index, the same members Equals compares, so the HashSet in
            /// SetShowSource and the combo box lookup agree.
            /// </summary>
            public override int GetHashCode()
            {
                return HashCodeHelper.GetHashCodeShallow(_side, _index);
            }

            /// <summary>
            /// Equal when side and level match; the name is not compared.
            /// </summary>
            public bool Equals(OrderSeriesItem other)
            {
                return _side == other._side && _index == other._index;
            }

            /// <summary>
            /// The combo box shows this name.
            /// </summary>
            public override string ToString()
            {
                return _name;
            }

            public Side Side
            {
                get { return _side; }
            }

            public int Index
            {
                get { return _index; }
            }

            public string Name
            {
                get { return _name; }
            }
        }
        #endregion
	}
}
