// Stand-in for the framework's WinForms chart control (namespace System.Windows.Forms.DataVisualization.Charting),
// which Mono ships as an empty shell. It holds only the types and members that the program's volatility editor
// uses: a Control that lays out its chart areas and legend, draws each area's axes with their titles, labels,
// intervals and grid, each series as a line through its points with their colours and markers, and the legend;
// it hit-tests data points and legend items and converts an axis's pixels to values. Cosmetic settings (shadows,
// gradients, label fitting styles, anti-aliasing, palette choice, user selection) are kept and not drawn.
// Written from the program's calls; no code of the framework's library is in it.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace System.Windows.Forms.DataVisualization.Charting
{
	public enum SeriesChartType { Point, Line }

	/// <summary>A Point series with no marker style draws squares.</summary>
	public enum MarkerStyle { None, Square, Diamond }

	public enum ChartElementType { Nothing, DataPoint, LegendItem }

	[Flags]
	public enum LabelAutoFitStyles
	{
		None = 0, IncreaseFont = 1, DecreaseFont = 2, StaggeredLabels = 4, LabelsAngleStep30 = 8,
		LabelsAngleStep45 = 16, LabelsAngleStep90 = 32, WordWrap = 64
	}

	public enum GradientStyle { None, LeftRight }

	/// <summary>Legends stand above the chart areas.</summary>
	public enum Docking { Top }

	/// <summary>Legend items stand in rows.</summary>
	public enum LegendStyle { Row }

	public enum LegendTableStyle { Wide }

	public enum ChartColorPalette { None, Bright }

	public enum TextAntiAliasingQuality { SystemDefault }

	/// <summary>A named part of a chart: a series, a chart area or a legend.</summary>
	public abstract class ChartNamedElement
	{
		internal Chart Chart;

		public string Name { get; set; }

		/// <summary>Asks the chart that holds this element to draw again.</summary>
		internal void Changed()
		{
			if (Chart != null)
				Chart.RequestRedraw();
		}
	}

	/// <summary>
	/// The chart's series, areas or legends. Changes draw the chart again and recompute its axes' automatic
	/// ranges, once only after SuspendUpdates ... ResumeUpdates.
	/// </summary>
	public class ChartNamedElementCollection<T> : Collection<T> where T : ChartNamedElement
	{
		private readonly Chart _chart;
		private int _suspended;

		internal ChartNamedElementCollection(Chart chart)
		{
			_chart = chart;
		}

		public T FindByName(string name)
		{
			return this.FirstOrDefault(x => x.Name == name);
		}

		public int IndexOf(string name)
		{
			for (int i = 0; i < Count; i++)
				if (this[i].Name == name)
					return i;
			return -1;
		}

		public void SuspendUpdates()
		{
			_suspended++;
		}

		public void ResumeUpdates()
		{
			if (_suspended > 0 && --_suspended == 0)
				_chart.ResetAutoValues();
		}

		protected override void InsertItem(int index, T item)
		{
			item.Chart = _chart;
			base.InsertItem(index, item);
			Changed();
		}

		protected override void SetItem(int index, T item)
		{
			this[index].Chart = null;
			item.Chart = _chart;
			base.SetItem(index, item);
			Changed();
		}

		protected override void RemoveItem(int index)
		{
			this[index].Chart = null;
			base.RemoveItem(index);
			Changed();
		}

		protected override void ClearItems()
		{
			foreach (var item in this)
				item.Chart = null;
			base.ClearItems();
			Changed();
		}

		private void Changed()
		{
			if (_suspended == 0)
				_chart.ResetAutoValues();
		}
	}

	/// <summary>
	/// A series' points. Adding or removing points recomputes the axes' automatic ranges; a point replaced in
	/// place (a dragged point) keeps the scale until the chart's ResetAutoValues.
	/// </summary>
	public class DataPointCollection : Collection<DataPoint>
	{
		private readonly Series _series;
		private int _suspended;

		internal DataPointCollection(Series series)
		{
			_series = series;
		}

		public void SuspendUpdates()
		{
			_suspended++;
		}

		public void ResumeUpdates()
		{
			if (_suspended > 0 && --_suspended == 0)
				Changed(true);
		}

		protected override void InsertItem(int index, DataPoint item)
		{
			item.Series = _series;
			base.InsertItem(index, item);
			Changed(true);
		}

		protected override void SetItem(int index, DataPoint item)
		{
			item.Series = _series;
			base.SetItem(index, item);
			Changed(false);
		}

		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);
			Changed(true);
		}

		protected override void ClearItems()
		{
			base.ClearItems();
			Changed(true);
		}

		private void Changed(bool rescale)
		{
			var chart = _series.Chart;
			if (chart == null || _suspended > 0)
				return;
			if (rescale)
				chart.ResetAutoValues();
			else
				chart.RequestRedraw();
		}
	}

	/// <summary>
	/// One value of a series. The X value is kept but not used: points stand by their position in the series,
	/// the first at 1, and the X axis shows their AxisLabel there. An empty point is not drawn and breaks the
	/// series' line.
	/// </summary>
	public class DataPoint
	{
		internal Series Series;
		private string _axisLabel;
		private bool _isEmpty;
		private Color _color;

		public DataPoint() : this(0, 0)
		{
		}

		public DataPoint(double xValue, double yValue)
		{
			XValue = xValue;
			YValues = new[] { yValue };
		}

		public double XValue { get; set; }
		public double[] YValues { get; set; }
		public object Tag { get; set; }

		public string AxisLabel
		{
			get { return _axisLabel ?? String.Empty; }
			set { _axisLabel = value; Changed(); }
		}

		public bool IsEmpty
		{
			get { return _isEmpty; }
			set { _isEmpty = value; Changed(); }
		}

		/// <summary>The marker's colour; empty takes the series' marker colour or colour.</summary>
		public Color Color
		{
			get { return _color; }
			set { _color = value; Changed(); }
		}

		private void Changed()
		{
			if (Series != null)
				Series.Changed();
		}
	}

	/// <summary>A line or points over one chart area (by name, else the first) and in one legend.</summary>
	public class Series : ChartNamedElement
	{
		private SeriesChartType _chartType;
		private Color _color;
		private Color _markerColor;
		private int _markerSize = 5;
		private MarkerStyle _markerStyle;

		public Series()
		{
			Points = new DataPointCollection(this);
		}

		public Series(string name) : this()
		{
			Name = name;
		}

		public DataPointCollection Points { get; private set; }
		public string ChartArea { get; set; }
		public string Legend { get; set; }
		public object Tag { get; set; }

		public SeriesChartType ChartType
		{
			get { return _chartType; }
			set { _chartType = value; Changed(); }
		}

		/// <summary>Empty takes a colour of the chart's palette by the series' place.</summary>
		public Color Color
		{
			get { return _color; }
			set { _color = value; Changed(); }
		}

		public Color MarkerColor
		{
			get { return _markerColor; }
			set { _markerColor = value; Changed(); }
		}

		public int MarkerSize
		{
			get { return _markerSize; }
			set { _markerSize = value; Changed(); }
		}

		public MarkerStyle MarkerStyle
		{
			get { return _markerStyle; }
			set { _markerStyle = value; Changed(); }
		}
	}

	public class LabelStyle
	{
		/// <summary>0 takes the axis's interval.</summary>
		public double Interval { get; set; }
	}

	public class Grid
	{
		public Grid()
		{
			Enabled = true;
		}

		/// <summary>0 takes the axis's interval.</summary>
		public double Interval { get; set; }
		public bool Enabled { get; set; }
	}

	public class TickMark : Grid
	{
	}

	/// <summary>A chart area's cursor along one axis; user selection is kept and not drawn.</summary>
	public class Cursor
	{
		public double Interval { get; set; }
		public bool IsUserSelectionEnabled { get; set; }
	}

	/// <summary>Where a chart area stands, in percent of the chart; Auto fills the room below the legend.</summary>
	public class ElementPosition
	{
		public ElementPosition()
		{
			Auto = true;
		}

		public bool Auto { get; set; }
		public float X { get; set; }
		public float Y { get; set; }
		public float Width { get; set; }
		public float Height { get; set; }
	}

	/// <summary>
	/// An axis of a chart area. Its scale is that of the chart's last layout: Minimum to Maximum over the
	/// pixels from PixelFrom, PixelLength long (negative upward for the Y axis).
	/// </summary>
	public class Axis
	{
		private readonly ChartArea _area;
		internal double Minimum;
		internal double Maximum = 1;
		internal double Step = 1;
		internal float PixelFrom;
		internal float PixelLength = 1;
		/// <summary>The values' range found by the last automatic scaling, null until it is found again.</summary>
		internal double[] AutoRange;

		internal Axis(ChartArea area)
		{
			_area = area;
			LabelStyle = new LabelStyle();
			MajorGrid = new Grid();
			MajorTickMark = new TickMark();
		}

		/// <summary>The step of labels and grid; one too small for the room grows by 2, 5, 10... times.</summary>
		public double Interval { get; set; }
		public LabelAutoFitStyles LabelAutoFitStyle { get; set; }
		public string Title { get; set; }
		public LabelStyle LabelStyle { get; private set; }
		public Grid MajorGrid { get; private set; }
		public TickMark MajorTickMark { get; private set; }

		/// <summary>The axis value at a pixel of the chart control's client area.</summary>
		public double PixelPositionToValue(double position)
		{
			if (_area.Chart != null)
				_area.Chart.EnsureLayout();
			return Minimum + (position - PixelFrom) / PixelLength * (Maximum - Minimum);
		}

		internal float ValueToPixelPosition(double value)
		{
			return PixelFrom + (float)((value - Minimum) / (Maximum - Minimum) * PixelLength);
		}
	}

	public class ChartArea : ChartNamedElement
	{
		/// <summary>The area's plot inside its axes, from the last layout.</summary>
		internal Rectangle PlotRectangle;
		internal Rectangle Bounds;
		internal bool VerticalXLabels;

		public ChartArea()
		{
			AxisX = new Axis(this);
			AxisY = new Axis(this);
			CursorX = new Cursor();
			CursorY = new Cursor();
			Position = new ElementPosition();
		}

		public Axis AxisX { get; private set; }
		public Axis AxisY { get; private set; }
		public Cursor CursorX { get; private set; }
		public Cursor CursorY { get; private set; }
		public ElementPosition Position { get; private set; }
		public Color ShadowColor { get; set; }
		public int ShadowOffset { get; set; }
	}

	/// <summary>The series' names with their line and marker, in rows above the chart areas.</summary>
	public class Legend : ChartNamedElement
	{
		public Legend()
		{
			BackColor = Color.White;
			BorderColor = Color.Black;
		}

		/// <summary>Near, Center or Far: where the rows stand across the chart.</summary>
		public StringAlignment Alignment { get; set; }
		public Color BackColor { get; set; }
		public GradientStyle BackGradientStyle { get; set; }
		public Color BackSecondaryColor { get; set; }
		public Color BorderColor { get; set; }
		public Docking Docking { get; set; }
		public bool InterlacedRows { get; set; }
		public LegendStyle LegendStyle { get; set; }
		public Color ShadowColor { get; set; }
		public int ShadowOffset { get; set; }
		public LegendTableStyle TableStyle { get; set; }
	}

	/// <summary>A legend's entry for one series, as a hit test finds it.</summary>
	public class LegendItem
	{
		public Color Color { get; set; }
		public string SeriesName { get; set; }
	}

	public class HitTestResult
	{
		public HitTestResult()
		{
			PointIndex = -1;
		}

		public ChartElementType ChartElementType { get; internal set; }
		/// <summary>The DataPoint or LegendItem hit; null for nothing.</summary>
		public object Object { get; internal set; }
		public Series Series { get; internal set; }
		public int PointIndex { get; internal set; }
		public ChartArea ChartArea { get; internal set; }
	}

	public class Chart : Control, ISupportInitialize
	{
		private const int SymbolWidth = 28;
		private static readonly Color[] s_brightColors =
		{
			Color.DodgerBlue, Color.Orange, Color.LimeGreen, Color.Crimson, Color.MediumOrchid, Color.Gold,
			Color.Turquoise, Color.SaddleBrown
		};

		private bool _initializing;
		private bool _layoutValid;
		private Rectangle _legendBounds;
		private readonly List<KeyValuePair<Rectangle, Series>> _legendItems = new List<KeyValuePair<Rectangle, Series>>();

		public Chart()
		{
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer
				| ControlStyles.ResizeRedraw, true);
			BackColor = Color.White;
			ChartAreas = new ChartNamedElementCollection<ChartArea>(this);
			Legends = new ChartNamedElementCollection<Legend>(this);
			Series = new ChartNamedElementCollection<Series>(this);
		}

		public ChartNamedElementCollection<ChartArea> ChartAreas { get; private set; }
		public ChartNamedElementCollection<Legend> Legends { get; private set; }
		public ChartNamedElementCollection<Series> Series { get; private set; }
		public ChartColorPalette Palette { get; set; }
		public TextAntiAliasingQuality TextAntiAliasingQuality { get; set; }

		public void BeginInit()
		{
			_initializing = true;
		}

		public void EndInit()
		{
			_initializing = false;
			ResetAutoValues();
		}

		/// <summary>Scales the axes anew to the values at the next drawing.</summary>
		public void ResetAutoValues()
		{
			foreach (var area in ChartAreas)
				area.AxisY.AutoRange = null;
			RequestRedraw();
		}

		internal void RequestRedraw()
		{
			_layoutValid = false;
			if (!_initializing)
				Invalidate();
		}

		public HitTestResult HitTest(int x, int y, ChartElementType requestedElement)
		{
			return HitTest(x, y, false, requestedElement)[0];
		}

		/// <summary>Finds the element of the requested types at a pixel: a single result, Nothing where none is.</summary>
		public HitTestResult[] HitTest(int x, int y, bool ignoreTransparent, params ChartElementType[] requestedElement)
		{
			EnsureLayout();
			HitTestResult result = null;
			if (requestedElement.Contains(ChartElementType.LegendItem))
			{
				foreach (var item in _legendItems.Where(i => i.Key.Contains(x, y)))
					result = new HitTestResult
					{
						ChartElementType = ChartElementType.LegendItem,
						Series = item.Value,
						Object = new LegendItem { SeriesName = item.Value.Name, Color = SeriesColor(item.Value) }
					};
			}
			if (result == null && requestedElement.Contains(ChartElementType.DataPoint))
				result = HitDataPoint(x, y);
			return new[] { result ?? new HitTestResult() };
		}

		/// <summary>The topmost point whose marker (at least 8 pixels) holds the pixel, 2 pixels' slack.</summary>
		private HitTestResult HitDataPoint(int x, int y)
		{
			foreach (var series in Series.Reverse())
			{
				var area = AreaOf(series);
				if (area == null)
					continue;
				float half = Math.Max(series.MarkerSize, 8) / 2f + 2;
				for (int i = 0; i < series.Points.Count; i++)
				{
					if (series.Points[i].IsEmpty)
						continue;
					var at = PointPosition(area, series, i);
					if (Math.Abs(x - at.X) <= half && Math.Abs(y - at.Y) <= half)
						return new HitTestResult
						{
							ChartElementType = ChartElementType.DataPoint,
							Object = series.Points[i],
							Series = series,
							PointIndex = i,
							ChartArea = area
						};
				}
			}
			return null;
		}

		private ChartArea AreaOf(Series series)
		{
			return ChartAreas.FindByName(series.ChartArea) ?? ChartAreas.FirstOrDefault();
		}

		private IEnumerable<Series> SeriesOf(ChartArea area)
		{
			return Series.Where(s => AreaOf(s) == area);
		}

		private static PointF PointPosition(ChartArea area, Series series, int index)
		{
			return new PointF(area.AxisX.ValueToPixelPosition(index + 1),
				area.AxisY.ValueToPixelPosition(series.Points[index].YValues[0]));
		}

		private Color SeriesColor(Series series)
		{
			return series.Color.IsEmpty ? s_brightColors[Series.IndexOf(series) % s_brightColors.Length] : series.Color;
		}

		protected override void OnSizeChanged(EventArgs e)
		{
			_layoutValid = false;
			base.OnSizeChanged(e);
		}

		internal void EnsureLayout()
		{
			if (_layoutValid)
				return;
			using (var bitmap = new Bitmap(1, 1))
			using (var graphics = Graphics.FromImage(bitmap))
				DoLayout(graphics);
		}

		#region Layout
		/// <summary>Places the legend's rows at the top and each area with its plot inside the axes' labels and titles.</summary>
		private void DoLayout(Graphics g)
		{
			var bounds = ClientRectangle;
			int top = LayoutLegend(g, bounds);
			foreach (var area in ChartAreas)
			{
				var position = area.Position;
				area.Bounds = position.Auto
					? Rectangle.FromLTRB(bounds.Left, top, bounds.Right, bounds.Bottom)
					: new Rectangle(bounds.Left + (int)(bounds.Width * position.X / 100), bounds.Top + (int)(bounds.Height * position.Y / 100),
						(int)(bounds.Width * position.Width / 100), (int)(bounds.Height * position.Height / 100));
				LayoutArea(g, area);
			}
			_layoutValid = true;
		}

		private int LayoutLegend(Graphics g, Rectangle bounds)
		{
			_legendItems.Clear();
			_legendBounds = Rectangle.Empty;
			var legend = Legends.FirstOrDefault();
			if (legend == null)
				return bounds.Top;
			int rowHeight = Font.Height + 4;
			int maxWidth = bounds.Width - 8;
			var rows = new List<List<KeyValuePair<int, Series>>> { new List<KeyValuePair<int, Series>>() };
			int rowWidth = 0;
			foreach (var series in Series.Where(s => s.Legend == null || s.Legend == legend.Name))
			{
				int width = SymbolWidth + (int)Math.Ceiling(g.MeasureString(series.Name, Font).Width) + 8;
				if (rowWidth > 0 && rowWidth + width > maxWidth)
				{
					rows.Add(new List<KeyValuePair<int, Series>>());
					rowWidth = 0;
				}
				rows[rows.Count - 1].Add(new KeyValuePair<int, Series>(width, series));
				rowWidth += width;
			}
			if (rows[0].Count == 0)
				return bounds.Top;
			int legendWidth = rows.Max(r => r.Sum(i => i.Key)) + 4;
			int left = legend.Alignment == StringAlignment.Near ? bounds.Left + 4
				: legend.Alignment == StringAlignment.Center ? bounds.Left + (bounds.Width - legendWidth) / 2
				: bounds.Right - 4 - legendWidth;
			_legendBounds = new Rectangle(left, bounds.Top + 4, legendWidth, rows.Count * rowHeight + 4);
			for (int r = 0; r < rows.Count; r++)
			{
				int x = left + 2;
				foreach (var item in rows[r])
				{
					_legendItems.Add(new KeyValuePair<Rectangle, Series>(
						new Rectangle(x, _legendBounds.Top + 2 + r * rowHeight, item.Key, rowHeight), item.Value));
					x += item.Key;
				}
			}
			return _legendBounds.Bottom + 4;
		}

		private void LayoutArea(Graphics g, ChartArea area)
		{
			var bounds = area.Bounds;
			var axisX = area.AxisX;
			var axisY = area.AxisY;
			int count = SeriesOf(area).Select(s => s.Points.Count).DefaultIfEmpty(0).Max();
			int fontHeight = Font.Height;

			// the Y scale for an estimated plot height gives the width of its labels
			ScaleY(area, bounds.Height - 3 * fontHeight - 24);
			float labelWidth = YLabels(axisY).Select(t => g.MeasureString(t, Font).Width).DefaultIfEmpty(0).Max();
			int left = bounds.Left + (String.IsNullOrEmpty(axisY.Title) ? 0 : fontHeight + 4) + (int)Math.Ceiling(labelWidth) + 10;
			int right = bounds.Right - 12;

			// X labels stand across when they fit beside each other, else upright
			float slot = (right - left) / (float)(count + 1) * XStep(axisX);
			float xLabelWidth = XLabels(area, count).Select(p => g.MeasureString(p.Value, Font).Width).DefaultIfEmpty(0).Max();
			area.VerticalXLabels = xLabelWidth > slot - 4;
			int labelBand = area.VerticalXLabels ? (int)Math.Min(Math.Ceiling(xLabelWidth), bounds.Height / 3) : fontHeight;
			int bottom = bounds.Bottom - (String.IsNullOrEmpty(axisX.Title) ? 0 : fontHeight + 4) - labelBand - 8;
			int top = bounds.Top + 8;
			area.PlotRectangle = Rectangle.FromLTRB(left, top, Math.Max(left + 1, right), Math.Max(top + 1, bottom));

			axisX.Minimum = 0;
			axisX.Maximum = count + 1;
			axisX.Step = XStep(axisX);
			axisX.PixelFrom = area.PlotRectangle.Left;
			axisX.PixelLength = area.PlotRectangle.Width;
			ScaleY(area, area.PlotRectangle.Height);
			axisY.PixelFrom = area.PlotRectangle.Bottom;
			axisY.PixelLength = -area.PlotRectangle.Height;
		}

		private static int XStep(Axis axis)
		{
			return Math.Max(1, (int)axis.Interval);
		}

		/// <summary>
		/// The Y axis spans the values of the area's points (found anew after ResetAutoValues), 5% beyond each end,
		/// rounded out to the labels' step: the axis's interval, grown until the labels stand at least a line
		/// and a half apart.
		/// </summary>
		private void ScaleY(ChartArea area, int height)
		{
			var axis = area.AxisY;
			if (axis.AutoRange == null)
			{
				var values = SeriesOf(area).SelectMany(s => s.Points).Where(p => !p.IsEmpty).Select(p => p.YValues[0])
					.Where(v => !double.IsNaN(v) && !double.IsInfinity(v)).ToList();
				axis.AutoRange = values.Count == 0 ? new[] { 0d, 1d } : new[] { values.Min(), values.Max() };
			}
			double low = axis.AutoRange[0], high = axis.AutoRange[1];
			double margin = high > low ? (high - low) * 0.05 : Math.Max(Math.Abs(high) * 0.05, 0.001);
			low -= margin;
			high += margin;
			int maxLabels = Math.Max(2, height / (Font.Height * 3 / 2));
			double baseStep = axis.Interval > 0 ? axis.Interval : Math.Pow(10, Math.Floor(Math.Log10((high - low) / maxLabels)));
			double step = baseStep;
			for (int k = 1; (high - low) / step > maxLabels; k++)
				step = baseStep * new[] { 1, 2, 5 }[k % 3] * Math.Pow(10, k / 3);
			axis.Step = step;
			axis.Minimum = Math.Floor(low / step) * step;
			axis.Maximum = Math.Ceiling(high / step) * step;
		}

		private static IEnumerable<string> YLabels(Axis axis)
		{
			int decimals = Math.Max(0, (int)-Math.Floor(Math.Log10(axis.Step) + 1e-9));
			int count = (int)Math.Round((axis.Maximum - axis.Minimum) / axis.Step);
			for (int k = 0; k <= count; k++)
				yield return (axis.Minimum + k * axis.Step).ToString("F" + decimals);
		}

		/// <summary>Each label position on the X axis with the first axis label of a point there.</summary>
		private IEnumerable<KeyValuePair<int, string>> XLabels(ChartArea area, int count)
		{
			int step = XStep(area.AxisX);
			for (int position = 1; position <= count; position += step)
			{
				string label = SeriesOf(area).Where(s => s.Points.Count >= position)
					.Select(s => s.Points[position - 1].AxisLabel).FirstOrDefault(t => t.Length > 0);
				yield return new KeyValuePair<int, string>(position, label ?? String.Empty);
			}
		}
		#endregion

		#region Drawing
		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			var g = e.Graphics;
			DoLayout(g);
			foreach (var area in ChartAreas)
				DrawArea(g, area);
			DrawLegend(g);
		}

		private void DrawArea(Graphics g, ChartArea area)
		{
			var plot = area.PlotRectangle;
			var axisX = area.AxisX;
			var axisY = area.AxisY;
			var right = new StringFormat { Alignment = StringAlignment.Far, LineAlignment = StringAlignment.Center };
			var centre = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Near };
			using (var gridPen = new Pen(Color.Gainsboro))
			{
				int k = 0;
				foreach (var label in YLabels(axisY))
				{
					float y = axisY.ValueToPixelPosition(axisY.Minimum + k++ * axisY.Step);
					if (axisY.MajorGrid.Enabled)
						g.DrawLine(gridPen, plot.Left, y, plot.Right, y);
					if (axisY.MajorTickMark.Enabled)
						g.DrawLine(Pens.Black, plot.Left - 4, y, plot.Left, y);
					g.DrawString(label, Font, Brushes.Black, new RectangleF(area.Bounds.Left, y - Font.Height, plot.Left - 5 - area.Bounds.Left, 2 * Font.Height), right);
				}
				int count = (int)axisX.Maximum - 1;
				foreach (var label in XLabels(area, count))
				{
					float x = axisX.ValueToPixelPosition(label.Key);
					if (axisX.MajorGrid.Enabled)
						g.DrawLine(gridPen, x, plot.Top, x, plot.Bottom);
					if (axisX.MajorTickMark.Enabled)
						g.DrawLine(Pens.Black, x, plot.Bottom, x, plot.Bottom + 4);
					if (!area.VerticalXLabels)
						g.DrawString(label.Value, Font, Brushes.Black, x, plot.Bottom + 5, centre);
					else
						DrawUpright(g, label.Value, new PointF(x - Font.Height / 2f, plot.Bottom + 5), false);
				}
			}
			g.DrawLine(Pens.Black, plot.Left, plot.Top, plot.Left, plot.Bottom);
			g.DrawLine(Pens.Black, plot.Left, plot.Bottom, plot.Right, plot.Bottom);
			if (!String.IsNullOrEmpty(axisX.Title))
				g.DrawString(axisX.Title, Font, Brushes.Black, plot.Left + plot.Width / 2f, area.Bounds.Bottom - Font.Height - 2, centre);
			if (!String.IsNullOrEmpty(axisY.Title))
				DrawUpright(g, axisY.Title, new PointF(area.Bounds.Left + 2,
					plot.Top + (plot.Height + g.MeasureString(axisY.Title, Font).Width) / 2), true);

			var oldClip = g.Clip;
			g.SetClip(Rectangle.Inflate(plot, 8, 8));
			g.SmoothingMode = SmoothingMode.AntiAlias;
			foreach (var series in SeriesOf(area))
				DrawSeries(g, area, series);
			g.SmoothingMode = SmoothingMode.Default;
			g.Clip = oldClip;
		}

		/// <summary>Writes text turned a quarter: reading upward from its start when up, else downward.</summary>
		private void DrawUpright(Graphics g, string text, PointF start, bool up)
		{
			var state = g.Save();
			g.TranslateTransform(start.X, start.Y);
			g.RotateTransform(up ? -90 : 90);
			g.DrawString(text, Font, Brushes.Black, 0, up ? 0 : -Font.Height);
			g.Restore(state);
		}

		private void DrawSeries(Graphics g, ChartArea area, Series series)
		{
			var color = SeriesColor(series);
			if (series.ChartType == SeriesChartType.Line)
			{
				using (var pen = new Pen(color, 2))
				{
					PointF? previous = null;
					for (int i = 0; i < series.Points.Count; i++)
					{
						if (series.Points[i].IsEmpty)
						{
							previous = null;
							continue;
						}
						var at = PointPosition(area, series, i);
						if (previous.HasValue)
							g.DrawLine(pen, previous.Value, at);
						previous = at;
					}
				}
			}
			var style = MarkerOf(series);
			if (style == MarkerStyle.None)
				return;
			for (int i = 0; i < series.Points.Count; i++)
			{
				var point = series.Points[i];
				if (point.IsEmpty)
					continue;
				var fill = !point.Color.IsEmpty ? point.Color : !series.MarkerColor.IsEmpty ? series.MarkerColor : color;
				DrawMarker(g, style, PointPosition(area, series, i), series.MarkerSize, fill);
			}
		}

		private static MarkerStyle MarkerOf(Series series)
		{
			return series.MarkerStyle == MarkerStyle.None && series.ChartType == SeriesChartType.Point ? MarkerStyle.Square : series.MarkerStyle;
		}

		private static void DrawMarker(Graphics g, MarkerStyle style, PointF at, float size, Color color)
		{
			float half = size / 2;
			using (var brush = new SolidBrush(color))
			{
				if (style == MarkerStyle.Diamond)
					g.FillPolygon(brush, new[]
					{
						new PointF(at.X, at.Y - half), new PointF(at.X + half, at.Y), new PointF(at.X, at.Y + half), new PointF(at.X - half, at.Y)
					});
				else
					g.FillRectangle(brush, at.X - half, at.Y - half, size, size);
			}
		}

		private void DrawLegend(Graphics g)
		{
			var legend = Legends.FirstOrDefault();
			if (legend == null || _legendBounds.IsEmpty)
				return;
			using (var back = new SolidBrush(legend.BackColor))
			using (var border = new Pen(legend.BorderColor))
			{
				g.FillRectangle(back, _legendBounds);
				g.DrawRectangle(border, _legendBounds);
			}
			var middle = new StringFormat { LineAlignment = StringAlignment.Center };
			foreach (var item in _legendItems)
			{
				var rect = item.Key;
				var series = item.Value;
				var color = SeriesColor(series);
				float y = rect.Top + rect.Height / 2f;
				if (series.ChartType == SeriesChartType.Line)
					using (var pen = new Pen(color, 2))
						g.DrawLine(pen, rect.Left + 2, y, rect.Left + SymbolWidth - 4, y);
				var style = MarkerOf(series);
				if (style != MarkerStyle.None)
					DrawMarker(g, style, new PointF(rect.Left + SymbolWidth / 2f - 1, y), Math.Min(series.MarkerSize, rect.Height - 6),
						series.MarkerColor.IsEmpty ? color : series.MarkerColor);
				g.DrawString(series.Name, Font, Brushes.Black, new RectangleF(rect.Left + SymbolWidth, rect.Top, rect.Width - SymbolWidth, rect.Height), middle);
			}
		}
		#endregion
	}
}
