/*
 * Holds back repeated row paints in a DataGridView and catches them up later. OnRowPrePaint counts
 * paints per row in _drawnRows; once a row reaches ThrottledPaintRedrawsPerInterval, its paint is
 * suppressed, the row goes into _rowsToRedraw and the timer starts. When the timer is running,
 * ApplyThrottleAndReset invalidates every held row still in the grid and clears both collections.
 * It runs on a timer tick, a key, the wheel, a scroll, a resize or a scroll-bar event. Selection
 * changes made with the mouse drop a row's count so they show at once. The class also sets the
 * faster row template, handles several Mono behaviours and works out column-header border sides
 * itself.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
	/// <summary>
	/// DataGridView implementation that delays Paint calls for performance.
	/// </summary>
	[DefaultEvent("CellContentClick")]
	internal class DataGridViewThrottledPaint : DataGridView
	{
		/// <summary>
		/// Timer period in milliseconds: a held row is caught up at most this long after the first
		/// paint was suppressed.
		/// </summary>
		private const int DefaultThrottledPaintInterval = 250; // 0.25s == 4 Hz
		/// <summary>
		/// With this default, a row is painted twice and its third paint is held back.
		/// </summary>
		private const int DefaultThrottledPaintRedrawsPerInterval = 2;

		/// <summary>
		/// Mono's grid repaints every row when any one changes, and a row whose paint is held back
		/// shows blank; there rows are not held back, and a right click asks for the cell's menu.
		/// </summary>
		static readonly bool s_isMono = Type.GetType("Mono.Runtime") != null;

		/// <summary>
		/// True only while the base handles a mouse press or move, so SetSelectedRowCore can tell
		/// selection changes made by the user from ones made in code.
		/// </summary>
		bool _userSelectionChanging;

		/// <summary>
		/// Paint count per row since the last reset; only ApplyThrottleAndReset clears it, and only
		/// while the timer runs.
		/// </summary>
		Dictionary<DataGridViewRow, uint> _drawnRows;
		/// <summary>
		/// Rows whose paint was suppressed; being a set, a row held back several times is
		/// invalidated once.
		/// </summary>
		HashSet<DataGridViewRow> _rowsToRedraw;
		/// <summary>
		/// Its Enabled flag also marks that at least one paint has been held back since the last
		/// reset.
		/// </summary>
		Timer _tmrTriggerPaint;
		int _throttledPaintRedrawsPerInterval;

		/// <summary>
		/// Lets the designer skip writing RowTemplate while it is still the DataGridViewRowImproved
		/// set in the constructor.
		/// </summary>
		bool ShouldSerializeRowTemplate()
		{
			DataGridViewRow rowTemplate = RowTemplate;
			return rowTemplate != null && !(rowTemplate is DataGridViewRowImproved);
		}

		public DataGridViewThrottledPaint()
		{
			// Set through the property so the default passes the same range check.
			ThrottledPaintRedrawsPerInterval = DefaultThrottledPaintRedrawsPerInterval;

			_tmrTriggerPaint = new Timer() { Interval = DefaultThrottledPaintInterval };
			_tmrTriggerPaint.Tick += EventApplyAndReset;

			_drawnRows = new Dictionary<DataGridViewRow, uint>();
			_rowsToRedraw = new HashSet<DataGridViewRow>();

			// The grid clones new rows from this template, so they use the cheaper Clone.
			RowTemplate = new DataGridViewRowImproved();

			// Get around the [Browsable(false)] on VerticalScrollBar.Scroll
			var method = typeof(DataGridView).GetMethod("DataGridViewVScrolled", BindingFlags.Instance | BindingFlags.NonPublic);
			// Mono's grid has no such handler; there the throttle is applied beside its own one.
			if (method == null)
			{
				VerticalScrollBar.Scroll += EventApplyAndReset;
				// Mono keeps its scrolled offset when the grid grows to show every row and hides its
				// scroll bar, so the top rows stay out of reach; the grid is scrolled back to the top.
				var monoScrolled = typeof(DataGridView).GetMethod("OnVScrollBarScroll", BindingFlags.Instance | BindingFlags.NonPublic);
				VerticalScrollBar.VisibleChanged += (sender, e) =>
				{
					// Acts only when the bar has just been hidden with rows still scrolled off the
					// top, and Mono's handler exists.
					if (VerticalScrollBar.Visible || VerticalScrollingOffset == 0 || monoScrolled == null) return;
					// The bar is set to 0 and Mono's handler is called with a First scroll to 0,
					// the call a scroll to the top would make.
					VerticalScrollBar.Value = 0;
					monoScrolled.Invoke(this, new object[] { VerticalScrollBar, new ScrollEventArgs(ScrollEventType.First, 0) });
				};
				// The framework handler reordering below does not apply here.
				return;
			}
			// Delegates compare by target and method, so this removes the grid's own scroll
			// handler; adding it back after EventApplyAndReset makes held rows get caught up
			// before the grid handles the scroll.
			var del = (ScrollEventHandler)Delegate.CreateDelegate(typeof(ScrollEventHandler), this, method);
			VerticalScrollBar.Scroll -= del;
			VerticalScrollBar.Scroll += EventApplyAndReset;
			VerticalScrollBar.Scroll += del;
		}

		/// <summary>
		/// Decides how many times a row may be redrawn each paint interval.
		/// </summary>
		[DefaultValue(DefaultThrottledPaintRedrawsPerInterval)]
		public int ThrottledPaintRedrawsPerInterval
		{
			get { return _throttledPaintRedrawsPerInterval; }
			set
			{
				// E.g. 1 lets each row paint once per interval; 0 or less would hold back every
				// paint, so it is rejected.
				if (value < 1)
					throw new ArgumentOutOfRangeException("Value may not be less than 1");

				_throttledPaintRedrawsPerInterval = value;
			}
		}

		/// <summary>
		/// Determines how long row paints are throttled for.
		/// </summary>
		[DefaultValue(DefaultThrottledPaintInterval)]
		public int ThrottledPaintInterval
		{
			// Stored only on the timer, which sets how long after the first held paint the
			// catch-up runs.
			get { return _tmrTriggerPaint.Interval; }
			set
			{
				if (value < 0)
					throw new ArgumentOutOfRangeException("Value may not be negative");

				_tmrTriggerPaint.Interval = value;
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Released only when disposing from code; the finalizer path leaves the managed
				// timer alone.
				if (_tmrTriggerPaint != null)
				{
					_tmrTriggerPaint.Dispose();
					_tmrTriggerPaint = null;
				}
			}
			base.Dispose(disposing);
		}

		protected override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
		{
			// Indexing Rows unshares the row, so each painted row becomes its own object and
			// dictionary key.
			var row = Rows[e.RowIndex];
			// The row's paint count; counts are not cleared until a paint has been held, so two
			// paints far apart still use up the allowance.
			uint renders = _drawnRows.GetOrAdd(row, 0u);
			// On Mono every paint goes through, because a held row shows blank there; the count
			// still rises.
			if (renders < this.ThrottledPaintRedrawsPerInterval || s_isMono)
			{
				_drawnRows[row] = renders + 1;
				base.OnRowPrePaint(e);
			}
			else
			{
				// Held: with the default of 2, the third paint lands here. Enabling a timer that
				// is already running does not restart it, so catch-up comes one interval after the
				// first hold.
				_tmrTriggerPaint.Enabled = true;
				_rowsToRedraw.Add(row);
				// The base still raises RowPrePaint for handlers; Handled is set afterwards so
				// none of them can let the row paint.
				base.OnRowPrePaint(e);
				e.Handled = true;
			}
		}

		protected override void SetSelectedRowCore(int rowIndex, bool selected)
		{
			DataGridViewRow row = Rows[rowIndex];
			// For a user click or drag-select, the row's count is dropped so its next paint goes
			// through at once; a row that had a count also leaves the held set, since that paint
			// redraws it.
			if (_userSelectionChanging && _drawnRows.Remove(row))
				_rowsToRedraw.Remove(row);

			base.SetSelectedRowCore(rowIndex, selected);
		}

		protected override bool ProcessDataGridViewKey(KeyEventArgs e)
		{
			// Held rows are caught up and counts reset before the key can move the current cell or
			// scroll the view.
			ApplyThrottleAndReset();
			return base.ProcessDataGridViewKey(e);
		}

		protected override void OnCellMouseDown(DataGridViewCellMouseEventArgs e)
		{
			// The flag is raised only around the base call, the span in which a click changes the
			// selection.
			_userSelectionChanging = true;
			base.OnCellMouseDown(e);
			_userSelectionChanging = false;
		}

		/// <summary>
		/// Mono's grid never asks for a cell's context menu; there a right click asks for it, as
		/// Windows does, and shows it.
		/// </summary>
		protected override void OnMouseUp(MouseEventArgs e)
		{
			// The hit test comes before the checks; a column index below 0 means the row header or
			// empty space, and a column header hit gives row index -1.
			base.OnMouseUp(e);
			var hit = HitTest(e.X, e.Y);
			if (e.Button != MouseButtons.Right || !s_isMono || hit.ColumnIndex < 0)
				return;
			var args = new DataGridViewCellContextMenuStripNeededEventArgs(hit.ColumnIndex, hit.RowIndex);
			OnCellContextMenuStripNeeded(args);
			// Shown at the pointer only when a handler or the cell supplies a menu.
			if (args.ContextMenuStrip != null)
				args.ContextMenuStrip.Show(this, e.Location);
		}

		/// <summary>
		/// Mono sorts on a click of any button; a right click only opens the column's menu.
		/// </summary>
		protected override void OnColumnHeaderMouseClick(DataGridViewCellMouseEventArgs e)
		{
			// This holds on every platform: right clicks on a column header never reach the base,
			// so they neither sort nor raise ColumnHeaderMouseClick.
			if (e.Button != MouseButtons.Right)
				base.OnColumnHeaderMouseClick(e);
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			// Moving the mouse with the button held extends the selection, so those changes also
			// count as user changes.
			_userSelectionChanging = true;
			base.OnMouseMove(e);
			_userSelectionChanging = false;
		}

		protected override void OnMouseWheel(MouseEventArgs e)
		{
			// Before the wheel scrolls, held rows are invalidated, so rows moving into view are
			// repainted with fresh counts.
			ApplyThrottleAndReset();
			base.OnMouseWheel(e);
		}

		protected override void OnScroll(ScrollEventArgs e)
		{
			// A second call during the same scroll returns early, because the first one turned the
			// timer off.
			ApplyThrottleAndReset();
			base.OnScroll(e);
		}

		protected override void OnResize(EventArgs e)
		{
			// A resize can bring new rows into view, so held rows are caught up first.
			ApplyThrottleAndReset();
			base.OnResize(e);
		}

		/// <summary>
		/// Adapter with the event signature, used for the timer's Tick and the vertical bar's
		/// Scroll.
		/// </summary>
		void EventApplyAndReset(object sender, EventArgs e)
		{
			ApplyThrottleAndReset();
		}

		void ApplyThrottleAndReset()
		{
			// A stopped timer means nothing was held back since the last reset, so the counts are
			// left as they are.
			if (!_tmrTriggerPaint.Enabled)
				return;

			// In order to keep the state of the view consistent with the state of the rows, 
			// all rows that have been skipped during throttling are invalidated.
			foreach (DataGridViewRow row in _rowsToRedraw)
			{
				// This checks whether the row is still a member of this grid. Rows may be removed from grids, 
				// which would normally lead to an exception. The loop would still have invalidated other still applicable rows.
				if (ReferenceEquals(row.DataGridView, this)
					&& row.Index >= 0)
				{
					InvalidateRow(row.Index);
				}
			}
			// Invalidate, then clear, then stop: every row gets its full allowance again, and the
			// next held paint starts a fresh interval.
			_rowsToRedraw.Clear();
			_drawnRows.Clear();
			_tmrTriggerPaint.Enabled = false;
		}

		#region Performance changes to header drawing
		// This change significantly improves row-header drawing performance for wide tables

		private bool RightToLeftInternal
		{
			// Read through the exposed member on each call; the border code below reads it up to
			// twice per header.
			get { return s_rightToLeftInternal[this]; }
		}
		static readonly TypeHelper.ExposedInstanceProperty<DataGridView, bool> s_rightToLeftInternal =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridView, bool>("RightToLeftInternal"));

		private bool CachedApplyVisualStylesToHeaderCells
		{
			get
			{
				// If ApplyVisualStylesToHeaderCells is used internally more than once, 
				// this will prevent the property from being retrieved through reflection again.
				if (_applyVisualStylesToHeaderCells == null)
					_applyVisualStylesToHeaderCells = ApplyVisualStylesToHeaderCells;

				return _applyVisualStylesToHeaderCells.Value;
			}
		}
		bool? _applyVisualStylesToHeaderCells;

		private bool ApplyVisualStylesToHeaderCells
		{
			get { return s_applyVisualStylesToHeaderCells[this]; }
		}
		static readonly TypeHelper.ExposedInstanceProperty<DataGridView, bool> s_applyVisualStylesToHeaderCells =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridView, bool>("ApplyVisualStylesToHeaderCells"));

		/// <summary>
		/// Setters for the four sides of a border style, written on the placeholder in place of its
		/// public side properties.
		/// </summary>
		static readonly TypeHelper.ExposedInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle> s_leftInternal =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle>("LeftInternal"));
		static readonly TypeHelper.ExposedInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle> s_rightInternal =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle>("RightInternal"));
		static readonly TypeHelper.ExposedInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle> s_topInternal =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle>("TopInternal"));
		static readonly TypeHelper.ExposedInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle> s_bottomInternal =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewAdvancedBorderStyle, DataGridViewAdvancedCellBorderStyle>("BottomInternal"));

		/// <summary>
		/// Decides each column header's border sides from the grid-wide style in All, right-to-left
		/// layout, whether row headers show, and the column's place. Adjusted styles are written
		/// into the placeholder and returned; styles kept as they are return the input.
		/// </summary>
		public override DataGridViewAdvancedBorderStyle AdjustColumnHeaderBorderStyle(
			DataGridViewAdvancedBorderStyle dataGridViewAdvancedBorderStyleInput,
			DataGridViewAdvancedBorderStyle dataGridViewAdvancedBorderStylePlaceholder,
			bool isFirstDisplayedColumn,
			bool isLastVisibleColumn)
		{
			// Without the framework's internal members the framework draws the headers itself.
			if (s_leftInternal == null || s_applyVisualStylesToHeaderCells == null || s_rightToLeftInternal == null)
				return base.AdjustColumnHeaderBorderStyle(dataGridViewAdvancedBorderStyleInput, dataGridViewAdvancedBorderStylePlaceholder, isFirstDisplayedColumn, isLastVisibleColumn);
			// Without visual styles, each interior vertical edge is drawn on one side only, so
			// neighbouring headers share one line.
			if (!this.ApplyVisualStylesToHeaderCells)
			{
				switch (dataGridViewAdvancedBorderStyleInput.All)
				{
					case DataGridViewAdvancedCellBorderStyle.Single:
						{
							// The first column with no row headers before it keeps all four sides
							// as given.
							if (isFirstDisplayedColumn && !this.RowHeadersVisible)
							{
								return dataGridViewAdvancedBorderStyleInput;
							}
							// Right-to-left moves the shared edge to the left side. E.g. left to
							// right, any later column gets left None, right Single, top and bottom
							// Single.
							if (this.RightToLeftInternal)
							{
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Single;
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
							}
							else
							{
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Single;
							}
							s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Single;
							s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Single;
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					// Inset and Outset come back unchanged.
					case DataGridViewAdvancedCellBorderStyle.Inset:
					case DataGridViewAdvancedCellBorderStyle.Outset:
						{
							return dataGridViewAdvancedBorderStyleInput;
						}
					// Region A sets the left side and B the right. The outer edge of the first
					// column with no row headers keeps the double style; other vertical edges get
					// the single form, the top stays double and the bottom single.
					case DataGridViewAdvancedCellBorderStyle.InsetDouble:
						{
							if (!this.RightToLeftInternal)
							{
								#region A
								if (isFirstDisplayedColumn)
								{
									if (this.RowHeadersVisible)
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
									}
									else
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.InsetDouble;
									}
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
								}
								#endregion
								#region B
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
								#endregion
							}
							else
							{
								#region A
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
								#endregion
								#region B
								if (!isFirstDisplayedColumn)
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
								}
								else
								{
									if (this.RowHeadersVisible)
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
									}
									else
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.InsetDouble;
									}
								}
								#endregion
							}

							#region Both
							s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.InsetDouble;
							s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
							#endregion
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					// Same pattern as InsetDouble, with the Outset styles.
					case DataGridViewAdvancedCellBorderStyle.OutsetDouble:
						{
							if (!this.RightToLeftInternal)
							{
								#region A
								if (isFirstDisplayedColumn)
								{
									if (this.RowHeadersVisible)
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
									}
									else
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
									}
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
								}
								#endregion
								#region B
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
								#endregion
							}
							else
							{
								#region A
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
								#endregion
								#region B
								if (!isFirstDisplayedColumn)
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
								}
								else
								{
									if (this.RowHeadersVisible)
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
									}
									else
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
									}
								}
								#endregion
							}

							#region Both
							s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
							s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
							#endregion
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					// Interior edges stay partial; the last visible column's outer edge becomes
					// Outset, and the first column's outer edge is Outset, or OutsetDouble without
					// row headers. E.g. a middle column, left to right: left and right
					// OutsetPartial, top OutsetDouble, bottom Outset.
					case DataGridViewAdvancedCellBorderStyle.OutsetPartial:
						{
							if (!this.RightToLeftInternal)
							{
								#region A
								if (isFirstDisplayedColumn)
								{
									if (this.RowHeadersVisible)
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
									}
									else
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
									}
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetPartial;
								}
								#endregion
								#region B
								if (isLastVisibleColumn)
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
								}
								else
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetPartial;
								}
								#endregion
							}
							else
							{
								#region A
								if (isLastVisibleColumn)
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetPartial;
								}
								#endregion
								#region B
								if (!isFirstDisplayedColumn)
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetPartial;
								}
								else
								{
									if (this.RowHeadersVisible)
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
									}
									else
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
									}
								}
								#endregion
							}

							#region Both
							s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
							s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
							#endregion
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					// Other values, such as None, return the input unchanged.
					default:
						{
							return dataGridViewAdvancedBorderStyleInput;
						}
				}
			}
			else
			{
				// With visual styles the vertical edges are mostly None, and only the first column
				// with no row headers draws an outer side.
				switch (dataGridViewAdvancedBorderStyleInput.All)
				{
					#region Adjusted
					case DataGridViewAdvancedCellBorderStyle.Single:
					case DataGridViewAdvancedCellBorderStyle.Inset:
					case DataGridViewAdvancedCellBorderStyle.Outset:
						{
							// E.g. Single, left to right, first column, no row headers: left
							// Single, right None, top and bottom Single; any other column gets
							// left and right None.
							if (isFirstDisplayedColumn && !this.RowHeadersVisible)
							{
								if (this.RightToLeftInternal)
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = dataGridViewAdvancedBorderStyleInput.All;
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = dataGridViewAdvancedBorderStyleInput.All;
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								}
								s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = dataGridViewAdvancedBorderStyleInput.All;
								s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = dataGridViewAdvancedBorderStyleInput.All;
							}
							else
							{
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = dataGridViewAdvancedBorderStyleInput.All;
								s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = dataGridViewAdvancedBorderStyleInput.All;
							}
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					// Left to right that outer side is InsetDouble; right to left it is Inset.
					case DataGridViewAdvancedCellBorderStyle.InsetDouble:
						{
							if (!this.RightToLeftInternal)
							{
								#region A
								if (isFirstDisplayedColumn)
								{
									if (this.RowHeadersVisible)
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
									}
									else
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.InsetDouble;
									}
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								}
								#endregion
								#region B
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								#endregion
							}
							else
							{
								#region A
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								#endregion
								#region B
								if (!isFirstDisplayedColumn)
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								}
								else
								{
									if (this.RowHeadersVisible)
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
									}
									else
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
									}
								}
								#endregion
							}

							#region Both
							s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.InsetDouble;
							s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Inset;
							#endregion
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					// OutsetPartial is treated as OutsetDouble here; the outer side is
					// OutsetDouble left to right and Outset right to left.
					case DataGridViewAdvancedCellBorderStyle.OutsetDouble:
					case DataGridViewAdvancedCellBorderStyle.OutsetPartial:
						{
							if (!this.RightToLeftInternal)
							{
								#region A
								if (isFirstDisplayedColumn)
								{
									if (this.RowHeadersVisible)
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
									}
									else
									{
										s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
									}
								}
								else
								{
									s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								}
								#endregion
								#region B
								s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								#endregion
							}
							else
							{
								#region A
								s_leftInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								#endregion
								#region B
								if (!isFirstDisplayedColumn)
								{
									s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
								}
								else
								{
									if (this.RowHeadersVisible)
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.None;
									}
									else
									{
										s_rightInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
									}
								}
								#endregion
							}

							#region Both
							s_topInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.OutsetDouble;
							s_bottomInternal[dataGridViewAdvancedBorderStylePlaceholder] = DataGridViewAdvancedCellBorderStyle.Outset;
							#endregion
							return dataGridViewAdvancedBorderStylePlaceholder;
						}
					#endregion
					// Other values return the input unchanged.
					default:
						{
							return dataGridViewAdvancedBorderStyleInput;
						}
				}
			}
		}

		#endregion
	}
}
