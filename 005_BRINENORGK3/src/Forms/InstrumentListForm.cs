/*
 * Shows subscribed instruments in a data-bound grid beside an order-entry panel, and saves and
 * restores the window's settings as a workspace item. Load takes a snapshot of Program.Instruments
 * and adds each instrument, after which collection-change notifications add or remove rows through
 * AddInstrument and RemoveInstrument, which keep _instrumentItems and the binding source in step.
 * Rows pass through _underlyingSource, whose per-column filter lists and universal formula filter
 * decide which items are shown. Cell clicks and selection changes feed prices, quantities and the
 * chosen instrument into orderEntry1, and its events push rate, yield, account, greek-model and
 * price-exponent changes back onto the listed instruments. InitializeComponent must run before the
 * constructor touches any control, since the control fields are only created there.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Event;
using BRINENOR.CALRAREN;
using static BRINENOR.CALRAREN.Core;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.SpreadBandit;
using BRINENOR.FormulaMaster;

namespace BRINENOR.GK3.Forms
{
	[System.Security.SuppressUnmanagedCodeSecurity()]
	internal class InstrumentListForm : WorkspaceForm
	{
		[System.Security.SuppressUnmanagedCodeSecurity()]
		[System.Runtime.Serialization.DataContract()]
		public class WItem : WorkspaceForm.WItem
		{
			[System.Runtime.Serialization.DataMember()]
			public bool BoldText;
			[System.Runtime.Serialization.DataMember()]
			public bool LargeText;
			[System.Runtime.Serialization.DataMember()]
			public bool ShowOrderPanel;
			[System.Runtime.Serialization.DataMember()]
			public Dictionary<string, Account> AdapterAccounts;
			[System.Runtime.Serialization.DataMember()]
			public DataGridViewWorkspaceData DataGridViewWorkspaceData;
			[System.Runtime.Serialization.DataMember()]
			List<PropertyFilterList> FilterLists;
			[System.Runtime.Serialization.DataMember()]
			bool ShowGreeks;
			[System.Runtime.Serialization.DataMember()]
			string FilterFormula;

			/// <summary>
			/// Reads every value straight from the live form, so it must be built after the form's
			/// controls and _underlyingSource exist.
			/// </summary>
			public WItem(InstrumentListForm marketWindow) : base(marketWindow)
			{
				this.BoldText = marketWindow.boldTextToolStripMenuItem.Checked;
				this.LargeText = marketWindow.largeTextToolStripMenuItem.Checked;
				this.ShowOrderPanel = marketWindow.showOrderPanelToolStripMenuItem.Checked;
				this.AdapterAccounts = marketWindow._adapterAccounts;
				this.DataGridViewWorkspaceData = new DataGridViewWorkspaceData(marketWindow.dgvInstruments);
				this.FilterLists = marketWindow._underlyingSource.GetFilterList();
				this.ShowGreeks = marketWindow.ShowGreeks;
				this.FilterFormula = marketWindow.FilterFormula;
			}

			/// <summary>
			/// Names the nested Loader as the type that restores this item, so the private Loader
			/// below is the one used instead of the base one.
			/// </summary>
			protected override System.Type LoaderType {
				get { return typeof(Loader); }
			}

			[System.Security.SuppressUnmanagedCodeSecurity]
			protected new class Loader : WorkspaceForm.WItem.Loader
			{
				/// <summary>
				/// Restores state onto a constructed form; setting the Checked values raises their
				/// CheckedChanged handlers, so fonts and order-panel visibility follow without
				/// separate calls.
				/// </summary>
				public Loader(WItem wItem, InstrumentListForm marketWindow) : base(wItem, marketWindow)
				{
					marketWindow.boldTextToolStripMenuItem.Checked = wItem.BoldText;
					marketWindow.largeTextToolStripMenuItem.Checked = wItem.LargeText;
					marketWindow.showOrderPanelToolStripMenuItem.Checked = wItem.ShowOrderPanel;
					marketWindow._adapterAccounts = wItem.AdapterAccounts;
					// A saved null formula leaves the form's current formula in place instead of
					// clearing it.
					if (wItem.FilterFormula != null)
					{
						marketWindow.FilterFormula = wItem.FilterFormula;
					}
					if (wItem.DataGridViewWorkspaceData != null)
					{
						wItem.DataGridViewWorkspaceData.LoadTo(marketWindow.dgvInstruments);
					}
					// Filter lists go in first so PropertyIsFiltered can answer for each column in
					// the loop below.
					if (wItem.FilterLists != null)
					{
						marketWindow._underlyingSource.SetFilterList(wItem.FilterLists);
						foreach (DataGridViewColumn column in marketWindow.dgvInstruments.Columns)
						{
							if (marketWindow._underlyingSource.PropertyIsFiltered(column.DataPropertyName))
							{
								// Appends a marker to the header of each column that carries a
								// saved filter, so the user can see which columns are filtered.
								column.HeaderText += " " + '∴';
							}
						}
					}
					// Only turns greeks on; a saved false leaves the order panel's greek model as
					// it already is.
					if (wItem.ShowGreeks)
					{
						marketWindow.orderEntry1.ShowGreeks();
					}
					// Runs last so the grid reflects the restored formula and filter lists
					// together.
					marketWindow.ApplyFilter();
				}
			}
		}

		/// <summary>
		/// Account chosen for each adapter, keyed by adapter name; seeded from each adapter's
		/// default account and updated when the order panel's account changes.
		/// </summary>
		Dictionary<string, Account> _adapterAccounts;
		/// <summary>
		/// Instrument of the last single selected row; lets SelectionChanged skip work when the
		/// same instrument is reselected and gives the spread editor its target.
		/// </summary>
		IInstrument _lastSelectedInstrument;
		/// <summary>
		/// Grid font size at construction, and that size times 1.5, used by the Large Text toggle.
		/// </summary>
		readonly float _smallFontSize;
		readonly float _largeFontSize;
		/// <summary>
		/// Exists only while greeks are shown; it periodically refreshes greek cells of displayed
		/// rows.
		/// </summary>
		Timer _greeksTimer;
		/// <summary>
		/// Variables module the filter parser reads; it is refreshed with each instrument just
		/// before the compiled formula runs.
		/// </summary>
		InstrumentListFormVariables _instrumentListFormVariables;
		Parser _filterParser;
		/// <summary>
		/// Compiled form of _filterFormula, or null when no formula is set.
		/// </summary>
		Func<double> _filterFunction;
		string _filterFormula;
		/// <summary>
		/// Filter menu for the header last right-clicked, kept as a field so it stays referenced
		/// while its menu is open.
		/// </summary>
		FilterContextMenu<InstrumentListFormItem> _filterContextMenu;
		bool _showGreeks;
		/// <summary>
		/// The open formula editor, or null; keeps at most one editor open per window.
		/// </summary>
		FormulaEntryForm _formulaEntry;

		public override WorkspaceForm.WItem ToWorkspace()
		{
			return new WItem(this);
		}

		/// <summary>
		/// Re-runs the list's filters over all items.
		/// </summary>
		public void ApplyFilter()
		{
			_underlyingSource.ApplyFilter();
		}

		/// <summary>
		/// Universal filter for one row: with no formula every row passes; otherwise null items or
		/// items without an instrument are hidden, and the formula is evaluated against that
		/// instrument's variables. A result of 0 or NaN hides the row, any other number shows it,
		/// so a formula returning 1 or -2.5 keeps the row.
		/// </summary>
		public bool FilterFunction(InstrumentListFormItem instrumentListFormItem)
		{
			if (_filterFunction == null)
			{
				return true;
			}
			if (instrumentListFormItem == null)
			{
				return false;
			}
			IInstrument instrument = instrumentListFormItem.Instrument;
			if (instrument == null)
			{
				return false;
			}
			// Variables must be loaded before the call because the compiled function reads them
			// from the shared module rather than taking arguments.
			_instrumentListFormVariables.UpdateVariables(instrument);
			var value = _filterFunction();
			return value != 0 && !RealHelper.IsNaN(value);
		}

		public string FilterFormula
		{
			get { return _filterFormula; }
			// A null or empty formula clears filtering; any other text is parsed into
			// _filterFunction and the list is refiltered. The menu's check mark, tooltip and the
			// Remove item's enabled state are then updated to match.
			set
			{
				_filterFormula = value;
				var newFilterExists = !String.IsNullOrEmpty(_filterFormula);
				if (newFilterExists)
				{
					_filterFunction = _filterParser.Parse(_filterFormula);
					SetUniversalFilter(FilterFunction);
				}
				else
				{
					_filterFunction = null;
					SetUniversalFilter(null);
				}
				conditionalFormulaFilteringToolStripMenuItem.ToolTipText = _filterFormula;
				conditionalFormulaFilteringToolStripMenuItem.Checked = newFilterExists;
				removeConditionalFormulaFiltersToolStripMenuItem.Enabled = newFilterExists;
			}
		}

		void SetUniversalFilter(Func<InstrumentListFormItem, bool> filterFunc)
		{
			// With _filterFunction cleared, FilterFunction lets every row through, so refiltering
			// here shows all rows again.
			_underlyingSource.UniversalFilter = FilterFunction;
			_underlyingSource.ApplyFilter();
		}

		public ReadOnlyDictionary<string, Account> AdapterAccounts
		{
			// Callers get a read-only view, so changes go through the account-change handler only.
			get { return _adapterAccounts.AsReadOnly(); }
		}

		public bool ShowGreeks
		{
			get { return _showGreeks; }
			// Shows or hides the six greek columns, then totals the widths of visible columns to
			// widen the form if the grid is now too narrow. For example two visible columns of 131
			// and 60 with zero dividers give 191, plus the last divider and 20 gives 211; a
			// 180-wide grid makes the form 31 wider.
			set
			{
				_showGreeks = value;
				deltaDataGridViewTextBoxColumn.Visible = _showGreeks;
				gammaDataGridViewTextBoxColumn.Visible = _showGreeks;
				rhoDataGridViewTextBoxColumn.Visible = _showGreeks;
				vegaDataGridViewTextBoxColumn.Visible = _showGreeks;
				impliedVolatilityDataGridViewTextBoxColumn.Visible = _showGreeks;
				thetaDataGridViewTextBoxColumn.Visible = _showGreeks;
				Int32 width = 0;
				Boolean first = true;
				foreach (DataGridViewColumn column in dgvInstruments.Columns)
				{
					if (column.Visible)
					{
						width += column.Width + column.DividerWidth;
						if (first)
						{
							// The first visible column adds its divider a second time, for the
							// grid's left edge.
							width += column.DividerWidth;
							first = false;
						}
					}
				}
				// Mono's GetLastColumn finds no visible column; the last visible one by display order
				// stands in for it there.
				width += (dgvInstruments.Columns.GetLastColumn(DataGridViewElementStates.Visible, DataGridViewElementStates.None)
					?? dgvInstruments.Columns.Cast<DataGridViewColumn>().Where(x => x.Visible).OrderBy(x => x.DisplayIndex).Last()).DividerWidth + 20;

				// The form only grows when greeks appear; hiding them leaves the width as it is.
				if (_showGreeks)
				{
					if (dgvInstruments.Width < width)
					{
						Width += width - dgvInstruments.Width;
					}

					if (_greeksTimer == null)
					{
						// Created in the components container, so it is disposed with the form if
						// still running; it ticks once a second.
						_greeksTimer = new Timer(components)
						{
							Interval = 1000,
							Enabled = true
						};
						_greeksTimer.Tick += _greeksTimer_Tick;
					}
				}
				else if (_greeksTimer != null)
				{
					_greeksTimer.Dispose();
					_greeksTimer = null;
				}
			}
		}

		/// <summary>
		/// Maps each instrument to its one row item, so add and remove can find the item bound to
		/// the grid.
		/// </summary>
		readonly Dictionary<IInstrument, InstrumentListFormItem> _instrumentItems = new Dictionary<IInstrument, InstrumentListFormItem>();
		/// <summary>
		/// Filtering, sortable list behind the binding source; Load sets it as the binding source's
		/// data source.
		/// </summary>
		readonly SuperBindingList<InstrumentListFormItem> _underlyingSource = new SuperBindingList<InstrumentListFormItem>();
		public InstrumentListForm()
		{
			this.InitializeComponent();
			// Moves the price-model column right after Expiry, and chains High, Low, Open, High
			// Limit and Low Limit in that order right after Change.
			priceModelDataGridViewTextBoxColumn.DisplayIndex = expiryDataGridViewTextBoxColumn.DisplayIndex + 1;
			highDataGridViewTextBoxColumn.DisplayIndex = changeDataGridViewTextBoxColumn.DisplayIndex + 1;
			lowDataGridViewTextBoxColumn.DisplayIndex = highDataGridViewTextBoxColumn.DisplayIndex + 1;
			openDataGridViewTextBoxColumn.DisplayIndex = lowDataGridViewTextBoxColumn.DisplayIndex + 1;
			highLimitDataGridViewTextBoxColumn.DisplayIndex = openDataGridViewTextBoxColumn.DisplayIndex + 1;
			lowLimitDataGridViewTextBoxColumn.DisplayIndex = highLimitDataGridViewTextBoxColumn.DisplayIndex + 1;
			txtRename.Text = Text;
			_smallFontSize = dgvInstruments.Font.Size;
			_largeFontSize = _smallFontSize * 1.5f;
			// One entry per adapter name, holding that adapter's default account; ToDictionary
			// throws if two adapters share a name.
			_adapterAccounts = Core.AdapterManager.Adapters.Values.ToDictionary(x => x.Name, x => x.DefaultAccount);
			_instrumentListFormVariables = new InstrumentListFormVariables();
			_filterFormula = null;
			_filterParser = new Parser();
			// The parser is given the variables module so formulas can name the per-instrument
			// values it exposes.
			_filterParser.AddModule(_instrumentListFormVariables);
		}

		protected override void Dispose(Boolean disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
				// Drops the collection subscription taken in Load, so no further add or remove
				// work is posted to a disposed form.
				Program.Instruments.UnsubscribeWith(Instruments_CollectionChanged);
			}
			base.Dispose(disposing);
		}

		void Instruments_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			// The notification may arrive on any thread; the work is posted to this form so grid
			// and dictionary changes happen on its UI thread. Only Add and Remove actions are
			// handled; other actions change nothing here.
			ControlHelper.Post(this, () =>
			{
				switch (e.Action)
				{
					case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
						foreach (IInstrument instrument in e.NewItems)
						{
							AddInstrument(instrument);
						}
						break;
					case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
						foreach (IInstrument instrument in e.OldItems)
						{
							RemoveInstrument(instrument);
						}
						break;
				}
			});
		}

		/// <summary>
		/// Raises greek property changes only for displayed rows, so the grid repaints those values
		/// once a second without touching off-screen items.
		/// </summary>
		void _greeksTimer_Tick(object sender, EventArgs e)
		{
			DataGridViewRowCollection rows = dgvInstruments.Rows;

			// Only rows currently on screen are refreshed. FirstDisplayedScrollingRowIndex is -1
			// on an empty grid (under Mono it can still name a row after a filter took every row
			// away), and GetNextRow returns -1 after the last displayed row, which ends the loop.
			Int32 rowIndex = dgvInstruments.FirstDisplayedScrollingRowIndex;
			while (rowIndex >= 0 && rowIndex < rows.Count)
			{
				((InstrumentListFormItem)rows[rowIndex].DataBoundItem).RaiseGreekPropertiesChanged();

				rowIndex = rows.GetNextRow(rowIndex, DataGridViewElementStates.Displayed);
			}
		}

		void showOrderPanelToolStripMenuItem_CheckedChanged(Object sender, EventArgs e)
		{
			// Hiding the top-docked panel lets the fill-docked grid take its space.
			pnlOrderDude.Visible = showOrderPanelToolStripMenuItem.Checked;
		}

		void txtRename_TextChanged(Object sender, EventArgs e)
		{
			// Paired with InstrumentListForm_TextChanged, which only writes back when the texts
			// differ, so the two handlers do not loop.
			this.Text = txtRename.Text;
		}

		/// <summary>
		/// Rebinds the price columns to decimal or native properties of the item. Any other mode
		/// throws.
		/// </summary>
		void OrderEntry_PriceDisplayModeChanged(Object sender, EventArgs e)
		{
			switch (orderEntry1.PriceDisplayMode)
			{
				case Enumeration.PriceDisplayMode.Decimal:
					askDataGridViewTextBoxColumn.DataPropertyName = "AskDecimal";
					bidDataGridViewTextBoxColumn.DataPropertyName = "BidDecimal";
					settleDataGridViewTextBoxColumn.DataPropertyName = "SettleDecimal";
					lastDataGridViewTextBoxColumn.DataPropertyName = "LastDecimal";
					changeDataGridViewTextBoxColumn.DataPropertyName = "ChangeDecimal";
					highDataGridViewTextBoxColumn.DataPropertyName = "HighDecimal";
					lowDataGridViewTextBoxColumn.DataPropertyName = "LowDecimal";
					openDataGridViewTextBoxColumn.DataPropertyName = "OpenDecimal";
					highLimitDataGridViewTextBoxColumn.DataPropertyName = "HighLimitDecimal";
					lowLimitDataGridViewTextBoxColumn.DataPropertyName = "LowLimitDecimal";
					break;
				case Enumeration.PriceDisplayMode.Native:
					askDataGridViewTextBoxColumn.DataPropertyName = "Ask";
					bidDataGridViewTextBoxColumn.DataPropertyName = "Bid";
					settleDataGridViewTextBoxColumn.DataPropertyName = "Settle";
					lastDataGridViewTextBoxColumn.DataPropertyName = "Last";
					changeDataGridViewTextBoxColumn.DataPropertyName = "Change";
					highDataGridViewTextBoxColumn.DataPropertyName = "High";
					lowDataGridViewTextBoxColumn.DataPropertyName = "Low";
					openDataGridViewTextBoxColumn.DataPropertyName = "Open";
					highLimitDataGridViewTextBoxColumn.DataPropertyName = "HighLimit";
					lowLimitDataGridViewTextBoxColumn.DataPropertyName = "LowLimit";
					break;
				default:
					throw new InvalidOperationException();
			}
		}

		private void InstrumentListForm_Load(object sender, EventArgs e)
		{
			// The designer raises Load too; skipping here keeps it from subscribing to live
			// instruments.
			if (DesignMode) return;
			_underlyingSource.NeedsComparer += List_NeedsComparer;
			_underlyingSource.FilteredItemsChanged += List_FilteredItemsChanged;
			// The binding source switches from the designer's type placeholder to the filtering
			// list here, after the list's events are hooked.
			instrumentListFormItemBindingSource.DataSource = _underlyingSource;
			instrumentListFormItemBindingSource.ListChanged += instrumentListFormItemBindingSource_ListChanged;
			IInstrument[] initialInstruments;
			// Subscribes and takes a copied array of the current instruments in one call, so
			// initial items come from the array and later ones from the handler.
			Program.Instruments.SubscribeWith(view => { var tmp = new IInstrument[view.Count]; view.CopyTo(tmp, 0); return tmp; }, out initialInstruments, Instruments_CollectionChanged);
			foreach (IInstrument instrument in initialInstruments)
			{
				AddInstrument(instrument);
			}
			// The model follows the Show Greeks box, which starts unchecked; Mono's model combo does
			// not bind late enough to clear the designer's value as Windows does.
			orderEntry1.GreekModel = null;
			// The handler is attached after the null assignment above, so that assignment does not
			// reach OrderEntry_GreekModelChanged.
			orderEntry1.GreekModelChanged += OrderEntry_GreekModelChanged;
			orderEntry1.PriceDisplayModeChanged += OrderEntry_PriceDisplayModeChanged;
		}

		/// <summary>
		/// Price columns sort with a comparer for the current display mode; other property types
		/// leave the comparer unset for the list to choose.
		/// </summary>
		void List_NeedsComparer(object sender, ComparerEventArgs e)
		{
			if (e.Property.PropertyType == typeof(Price))
			{
				e.Comparer = new PriceComparer(orderEntry1.PriceDisplayMode);
			}
		}


		public void OrderEntry_GreekModelChanged(Object sender, EventArgs e)
		{
			// Greeks show whenever a greek model is chosen and hide when it is cleared.
			this.ShowGreeks = orderEntry1.GreekModel.HasValue;
		}

		void boldTextToolStripMenuItem_CheckedChanged(Object sender, EventArgs e)
		{
			// Keeps the current font and size and switches only its style; headers share the same
			// font.
			var style = new System.Drawing.Font(dgvInstruments.DefaultCellStyle.Font, boldTextToolStripMenuItem.Checked ? System.Drawing.FontStyle.Bold : System.Drawing.FontStyle.Regular);
			dgvInstruments.DefaultCellStyle.Font = style;
			dgvInstruments.ColumnHeadersDefaultCellStyle.Font = style;
		}

		/// <summary>
		/// Scales column widths by 1.5 or its inverse with the font, so a 60-wide column becomes 90
		/// and goes back to 60. Updates are suspended during the changes and the grid is refreshed
		/// at the end.
		/// </summary>
		void largeTextToolStripMenuItem_CheckedChanged(Object sender, EventArgs e)
		{
			var large = largeTextToolStripMenuItem.Checked;
			var newSize = large ? _largeFontSize : _smallFontSize;
			var factor = large ? 1.5f : 1 / 1.5f;
			ControlUpdateHelper.BeginUpdate(dgvInstruments);
			foreach (DataGridViewColumn column in dgvInstruments.Columns)
			{
				column.Width = (Int32)(column.Width * factor);
			}
			var oldFont = dgvInstruments.DefaultCellStyle.Font;
			var font = new System.Drawing.Font(oldFont.FontFamily, newSize, oldFont.Style);
			dgvInstruments.DefaultCellStyle.Font = font;
			dgvInstruments.ColumnHeadersDefaultCellStyle.Font = font;
			// Rows take the text's height, as Mono draws no text that does not fit its row.
			dgvInstruments.RowTemplate.Height = font.Height + 9;
			foreach (DataGridViewRow row in dgvInstruments.Rows)
			{
				row.Height = dgvInstruments.RowTemplate.Height;
			}
			ControlUpdateHelper.EndUpdate(dgvInstruments, true);
		}

		void AddInstrument(IInstrument instrument)
		{
			// The factory builds the row item, gives greek-capable instruments the order panel's
			// current rate, and adds the item to the binding source so the grid shows it.
			_instrumentItems.GetOrAdd(instrument, (instrument1) =>
			{
				var item = new InstrumentListFormItem(instrument1, this, components);
				var instrumentGreek = instrument as IInstrumentGreek;
				if (instrumentGreek != null)
				{
					instrumentGreek.Rate = orderEntry1.Rate;
				}
				instrumentListFormItemBindingSource.Add(item);
				return item;
			});
		}

		/// <summary>
		/// Marks greeks stale on every listed option whose underlying is the given instrument.
		/// </summary>
		public void ForceUpdateGreeks(IInstrument underlying)
		{
			IInstrumentGreek instrumentGreek;

			foreach (InstrumentListFormItem instrumentListFormItem in instrumentListFormItemBindingSource)
			{
				instrumentGreek = instrumentListFormItem.InstrumentGreek;
				if (instrumentGreek != null && instrumentGreek.Underlying == underlying)
				{
					instrumentGreek.InvalidateGreeks();
				}
			}
		}

		/// <summary>
		/// Removes the row if the instrument is listed, then clears the last selection and the
		/// order panel's instrument when they refer to it, whether or not a row was found.
		/// </summary>
		public void RemoveInstrument(IInstrument instrument)
		{
			InstrumentListFormItem item;
			if (_instrumentItems.TryGetValue(instrument, out item))
			{
				instrumentListFormItemBindingSource.Remove(item);
				_instrumentItems.Remove(instrument);
			}

			if (_lastSelectedInstrument == instrument)
			{
				_lastSelectedInstrument = null;
			}
			if (orderEntry1.SelectedInstrument == instrument)
			{
				orderEntry1.SelectedInstrument = null;
			}
		}

		/// <summary>
		/// Put rows get a light gray background and gold when selected; other rows white and khaki.
		/// Bid-side columns draw in blue and ask-side ones in red; a flashing bid or ask cell
		/// inverts to a solid colored background with white text.
		/// </summary>
		void dgvInstruments_CellFormatting(Object sender, DataGridViewCellFormattingEventArgs e)
		{
			var instrumentListFormItem = (InstrumentListFormItem)dgvInstruments.Rows[e.RowIndex].DataBoundItem;
			Color backgroundColor;
			Color selectedBackgroundColor;
			Color newForeColor;
			Int32 columnIndex = e.ColumnIndex;

			if (instrumentListFormItem.CallPut == CallPut.Put)
			{
				backgroundColor = Color.LightGray;
				selectedBackgroundColor = Color.Gold;
			}
			else
			{
				backgroundColor = Color.White;
				selectedBackgroundColor = Color.Khaki;
			}

			if (columnIndex == bidQuantityDataGridViewTextBoxColumn.Index || columnIndex == workingBidQuantityDataGridViewTextBoxColumn.Index)
			{
				newForeColor = Color.Blue;
			}
			else if (columnIndex == askQuantityDataGridViewTextBoxColumn.Index || columnIndex == workingAskQuantityDataGridViewTextBoxColumn.Index)
			{
				newForeColor = Color.Red;
			}
			else if (columnIndex == bidDataGridViewTextBoxColumn.Index)
			{
				if (instrumentListFormItem.BidFlash)
				{
					backgroundColor = Color.Blue;
					selectedBackgroundColor = Color.Blue;
					newForeColor = Color.White;
				}
				else
				{
					newForeColor = Color.Blue;
				}
			}
			else if (columnIndex == askDataGridViewTextBoxColumn.Index)
			{
				if (instrumentListFormItem.AskFlash)
				{
					backgroundColor = Color.Red;
					selectedBackgroundColor = Color.Red;
					newForeColor = Color.White;
				}
				else
				{
					newForeColor = Color.Red;
				}
			}
			else if (columnIndex == workingAskQuantityDataGridViewTextBoxColumn.Index)
			{
				if (instrumentListFormItem.WorkingAskQuantity > 0)
				{
					backgroundColor = Color.Red;
					selectedBackgroundColor = Color.Red;
					newForeColor = Color.White;
				}
				else
				{
					newForeColor = Color.Red;
				}
			}
			else if (columnIndex == workingBidQuantityDataGridViewTextBoxColumn.Index)
			{
				if (instrumentListFormItem.WorkingBidQuantity > 0)
				{
					backgroundColor = Color.Blue;
					selectedBackgroundColor = Color.Blue;
					newForeColor = Color.White;
				}
				else
				{
					newForeColor = Color.Blue;
				}
			}
			else if (columnIndex == descriptionDataGridViewTextBoxColumn.Index && instrumentListFormItem.IsNewItem)
			{
				backgroundColor = Color.Green;
				selectedBackgroundColor = Color.Green;
				newForeColor = Color.White;
			}
			else
			{
				newForeColor = e.CellStyle.ForeColor;
			}

			e.CellStyle.BackColor = backgroundColor;
			e.CellStyle.SelectionBackColor = selectedBackgroundColor;
			e.CellStyle.ForeColor = newForeColor;
			// Selection text keeps the same color as normal text, so selected rows still show bid
			// blue and ask red.
			e.CellStyle.SelectionForeColor = newForeColor;
		}

		/// <summary>
		/// Acts only on a single selected row; otherwise the Edit Spread item is hidden. Work is
		/// skipped when the same instrument is selected again.
		/// </summary>
		void dgvInstruments_SelectionChanged(Object sender, EventArgs e)
		{
			if (dgvInstruments.SelectedRows.Count != 1)
			{
				editSpreadToolStripMenuItem.Visible = false;
				return;
			}
			var instrument = ((InstrumentListFormItem)dgvInstruments.SelectedRows[0].DataBoundItem).Instrument;
			if (instrument != _lastSelectedInstrument)
			{
				var spreadBanditCore = Program.HasSpreadBanditCore;
				// Spread instruments are only recognised when the spread core is loaded; for them
				// the menu item reads Remove and Edit Spread shows.
				var spreadBanditInstrument = spreadBanditCore && IsSpreadBanditInstrument(instrument);
				unsubscribeToolStripMenuItem.Text = spreadBanditInstrument ? "Remove" : " Unsubscribe";
				editSpreadToolStripMenuItem.Visible = spreadBanditInstrument;

				orderEntry1.SelectedInstrument = instrument;
				// The order price starts at the instrument's last price.
				orderEntry1.Price = instrument != null ? instrument.Last : Price.Empty;
				_lastSelectedInstrument = instrument;
			}
		}

		static bool IsSpreadBanditInstrument(IInstrument instrument)
		{
			return instrument is SpreadInstrument;
		}

		/// <summary>
		/// Header clicks and rows without an instrument do nothing. Price columns copy that price
		/// into the order panel; quantity columns copy that quantity.
		/// </summary>
		void dgvInstruments_CellClick(Object sender, DataGridViewCellEventArgs e)
		{
			var rowIndex = e.RowIndex;
			var columnIndex = e.ColumnIndex;
			if (rowIndex < 0)
			{
				return;
			}

			var row = dgvInstruments.Rows[rowIndex];
			var instrumentListFormItem = (InstrumentListFormItem)row.DataBoundItem;
			var instrument = instrumentListFormItem.Instrument;
			if (instrument == null)
			{
				return;
			}

			if (columnIndex == bidDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Price = instrumentListFormItem.Bid;
			}
			else if (columnIndex == askDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Price = instrumentListFormItem.Ask;
			}
			else if (columnIndex == lastDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Price = instrumentListFormItem.Last;
			}
			else if (columnIndex == settleDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Price = instrumentListFormItem.Settle;
			}
			else if (columnIndex == lastQuantityDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Quantity = instrumentListFormItem.LastQuantityFlat;
			}
			else if (columnIndex == askQuantityDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Quantity = instrumentListFormItem.AskQuantityFlat;
			}
			else if (columnIndex == bidQuantityDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Quantity = instrumentListFormItem.BidQuantityFlat;
			}
			else if (columnIndex == workingAskQuantityDataGridViewTextBoxColumn.Index)
			{
				// Working quantities are cast to the panel's unsigned quantity type.
				orderEntry1.Quantity = (UInt32)instrumentListFormItem.WorkingAskQuantity;
			}
			else if (columnIndex == workingBidQuantityDataGridViewTextBoxColumn.Index)
			{
				orderEntry1.Quantity = (UInt32)instrumentListFormItem.WorkingBidQuantity;
			}
		}

		/// <summary>
		/// Each item a filter change brings into view is flagged new, which paints its description
		/// cell green.
		/// </summary>
		void List_FilteredItemsChanged(object sender, FilteredItemsChangedEventArgs e)
		{
			foreach (InstrumentListFormItem instrumentListFormItem in e.ItemsFilteredIn)
			{
				if (instrumentListFormItem != null)
				{
					instrumentListFormItem.IsNewItem = true;
				}
			}
		}

		/// <summary>
		/// CallPut and IsNewItem drive cell colors, so a change to either resets the row to make
		/// the grid repaint it; other property changes are left to normal binding.
		/// </summary>
		void instrumentListFormItemBindingSource_ListChanged(Object sender, ListChangedEventArgs e)
		{
			if (e.ListChangedType == ListChangedType.ItemChanged)
			{
				var propDesc = e.PropertyDescriptor;
				if (propDesc == null)
				{
					return;
				}
				switch (propDesc.Name)
				{
					case "CallPut":
					case "IsNewItem":
						instrumentListFormItemBindingSource.ResetItem(e.NewIndex);
						break;
				}
			}
		}

		/// <summary>
		/// Pushes the new rate to every listed greek-capable instrument.
		/// </summary>
		void orderEntry1_RateChanged(Object sender, EventArgs e)
		{
			var newRate = orderEntry1.Rate;
			IInstrumentGreek instrumentGreek;
			foreach (InstrumentListFormItem instrumentListFormItem in instrumentListFormItemBindingSource)
			{
				instrumentGreek = instrumentListFormItem.Instrument as IInstrumentGreek;
				if (instrumentGreek != null)
				{
					instrumentGreek.Rate = newRate;
				}
			}
		}

		/// <summary>
		/// Pushes the new yield to every listed greek-capable instrument.
		/// </summary>
		void orderEntry1_YieldChanged(Object sender, EventArgs e)
		{
			var newYield = orderEntry1.Yield;
			IInstrumentGreek instrumentGreek;
			foreach (InstrumentListFormItem instrumentListFormItem in instrumentListFormItemBindingSource)
			{
				instrumentGreek = instrumentListFormItem.Instrument as IInstrumentGreek;
				if (instrumentGreek != null)
				{
					instrumentGreek.Yield = newYield;
				}
			}
		}

		/// <summary>
		/// A header right-click gets a filter menu built on that column's property and its current
		/// criteria, except greek columns, which get none. A cell right-click on an unselected row
		/// first makes it current, which selects the whole row, so the instrument menu acts on it.
		/// </summary>
		void dgvInstruments_CellContextMenuStripNeeded(Object sender, DataGridViewCellContextMenuStripNeededEventArgs e)
		{
			var rowIndex = e.RowIndex;
			var columnIndex = e.ColumnIndex;
			DataGridViewColumn sortColumn;
			if (rowIndex == -1)
			{
				//greeks have no filter
				if (columnIndex == impliedVolatilityDataGridViewTextBoxColumn.Index ||
					columnIndex == deltaDataGridViewTextBoxColumn.Index ||
					columnIndex == gammaDataGridViewTextBoxColumn.Index ||
					columnIndex == thetaDataGridViewTextBoxColumn.Index ||
					columnIndex == vegaDataGridViewTextBoxColumn.Index ||
					columnIndex == rhoDataGridViewTextBoxColumn.Index)
				{
					return;
				}
				sortColumn = dgvInstruments.Columns[columnIndex];
				_filterContextMenu = new FilterContextMenu<InstrumentListFormItem>(_underlyingSource, sortColumn, dgvInstruments, _underlyingSource.GetFilterCriteria(sortColumn.DataPropertyName));
				e.ContextMenuStrip = _filterContextMenu.ContextMenuStrip;
				return;
			}
			var row = dgvInstruments.Rows[e.RowIndex];
			if (!dgvInstruments.SelectedRows.Contains(row))
			{
				dgvInstruments.CurrentCell = dgvInstruments[columnIndex, rowIndex];
			}
			e.ContextMenuStrip = mnuInstrumentContext;
		}

		/// <summary>
		/// Remembers the chosen account for the selected instrument's adapter and resets positions
		/// on every row from that same source.
		/// </summary>
		void orderEntry1_SelectedAccountChanged(Object sender, EventArgs e)
		{
			if (_lastSelectedInstrument == null)
			{
				return;
			}
			var adapterName = _lastSelectedInstrument.Identifier.Source;
			_adapterAccounts[adapterName] = orderEntry1.SelectedAccount;

			var rowsToReset = instrumentListFormItemBindingSource.Cast<InstrumentListFormItem>().Where(instrumentItem => instrumentItem.Source == adapterName);
			foreach (var instrumentItem in rowsToReset)
			{
				instrumentItem.ResetPosition();
			}
		}

		/// <summary>
		/// Double-clicking a row opens its depth window with the order panel's account; header
		/// double-clicks are ignored.
		/// </summary>
		void dgvInstruments_CellDoubleClick(Object sender, DataGridViewCellEventArgs e)
		{
			var rowIndex = e.RowIndex;
			if (rowIndex == -1)
			{
				return;
			}

			var row = dgvInstruments.Rows[rowIndex];
			var instrumentListFormItem = (InstrumentListFormItem)row.DataBoundItem;

			new InstrumentDepthForm(instrumentListFormItem.Instrument, orderEntry1.SelectedAccount).Show();
		}

		void InstrumentListForm_TextChanged(Object sender, EventArgs e)
		{
			if (txtRename.Text != Text)
			{
				txtRename.Text = Text;
			}
		}

		/// <summary>
		/// Detaches each selected instrument in turn and stops at the first BeginDetach that
		/// returns false.
		/// </summary>
		void unsubscribeToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			foreach (DataGridViewRow row in dgvInstruments.SelectedRows)
			{
				var instrumentListFormItem = (InstrumentListFormItem)row.DataBoundItem;
				if (!InstrumentHelper.BeginDetach(instrumentListFormItem.Instrument, this))
				{
					break;
				}
			}
		}

		#region WindowToolStripMenuItemDropDownItems
		void marketDepthToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			// Instruments are gathered into a list before any window opens.
			var instruments = dgvInstruments.SelectedRows
				.Cast<DataGridViewRow>()
				.Select(selRow => ((InstrumentListFormItem)selRow.DataBoundItem).Instrument)
				.ToList();

			foreach (var instrument in instruments)
			{
				var instrumentDepthForm = new InstrumentDepthForm(instrument, orderEntry1.SelectedAccount)
				{
					TextSize = largeTextToolStripMenuItem.Checked ? TextSize.Large : TextSize.Small,
					Instrument = instrument
				};
				instrumentDepthForm.Show();
			}
		}

		void optionsSheetPrinterToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			var optionsSheetForm = new OptionsSheetForm();
			optionsSheetForm.Show();
		}

		void instrumentManagerToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			InstrumentManagerForm.Open();
		}

		#region Conditional Formula Filtering
		/// <summary>
		/// Opens one formula editor per window, or brings the open one to the front.
		/// </summary>
		void conditionalFormulaFilteringToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			if (_formulaEntry == null)
			{
				_formulaEntry = new FormulaEntryForm(this, _instrumentListFormVariables, FilterFormula);
				_formulaEntry.FormClosed += formulaEntry_Closed;
				_formulaEntry.Show(this);
			}
			else
			{
				_formulaEntry.Activate();
			}
		}

		/// <summary>
		/// Unhooks and forgets the editor so the next click opens a new one.
		/// </summary>
		void formulaEntry_Closed(Object sender, EventArgs e)
		{
			if (_formulaEntry != null)
			{
				_formulaEntry.FormClosed -= formulaEntry_Closed;
				_formulaEntry = null;
			}
		}

		void removeConditionalFormulaFiltersToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			// Clearing the formula also unchecks the filtering item and disables this one through
			// the FilterFormula setter.
			this.FilterFormula = null;
		}
		#endregion
		#endregion

		#region Context Menus
		#region Instrument Listview
		/// <summary>
		/// The menu item is only visible when a single spread row is selected. Editing is refused
		/// while any order of the spread is working or pending.
		/// </summary>
		void editSpreadToolStripMenuItem_Click(Object sender, EventArgs e)
		{
			var spreadInstrument = (SpreadInstrument)_lastSelectedInstrument;
			if (spreadInstrument.Orders.Any(x => x.Value.SimpleStatus == SimpleOrderStatus.Working || x.Value.IsPending))
			{
				MessageBox.Show(this, "You cannot edit a spread with working or pending orders", "Cannot edit spread");
				return;
			}
			SpreadStrategyForm.Open(spreadInstrument);
		}
		#endregion
		#endregion

		void orderEntry1_PriceExponentIncremented(object sender, EventArgs e)
		{
			ManglePriceModel(1);
		}

		void orderEntry1_PriceExponentDecremented(object sender, EventArgs e)
		{
			ManglePriceModel(-1);
		}

		/// <summary>
		/// Steps the price exponent of each selected instrument by increment, in row order. An
		/// exponent model moves by one and is skipped if the result passes 10 either way, so 10
		/// plus 1 leaves that row alone. An identity model, or any other model the user agrees to
		/// replace, becomes exponent ±1. Declining either prompt stops the loop, so later rows stay
		/// unchanged.
		/// </summary>
		void ManglePriceModel(Int32 increment)
		{
			foreach (var item in dgvInstruments.SelectedRows
				.Cast<DataGridViewRow>()
				.OrderBy(row => row.Index)
				.Select(row => (InstrumentListFormItem)row.DataBoundItem))
			{
				var instrument = item.Instrument;
				var currentPriceModel = instrument.PriceModel;
				Int32 newExponent;
				var currentExponentPriceModel = currentPriceModel as ExponentPriceModel;
				if (currentExponentPriceModel != null)
				{
					newExponent = currentExponentPriceModel.Exponent + increment;
					if (Math.Abs(newExponent) > 10)
					{
						continue;
					}
				}
				else if (currentPriceModel is IdentityPriceModel || ConfirmSquashNonExponent(instrument))
				{
					newExponent = increment;
				}
				else
				{
					return;
				}

				var leaseStore = instrument.LeaseStore;
				var lessees = leaseStore.GetLessees();
				// Finds distinct strategies that own an instrument list leasing this instrument
				// and have started but not completed.
				var enabledStrategies = lessees.OfType<InstrumentList>().Select(instrumentList => instrumentList.Owner).OfType<Strategies.StrategyBase>().Distinct().Where(strategy => strategy.Status != StrategyStatus.NotStarted && strategy.Status != StrategyStatus.Complete);
				var strategyNames = enabledStrategies.Select(strategy => strategy.Name).ToList();

				if (strategyNames.Count > 0 && !ConfirmPriceModelChangeStrategies(instrument, strategyNames))
				{
					return;
				}

				instrument.PriceModel = ExponentPriceModel.For(newExponent);
			}
		}

		bool ConfirmSquashNonExponent(IInstrument instrument)
		{
			var decision = MessageBox.Show(this, String.Format("{0} currently has a non-exponent price model set.\nWould you like to continue?", instrument.ShortDescription), "Price Model", MessageBoxButtons.YesNo);
			return decision == DialogResult.Yes;
		}

		bool ConfirmPriceModelChangeStrategies(IInstrument instrument, IList<String> strategyNames)
		{
			// Chooses singular or plural wording: two names give "enabled strategies" and "them",
			// with names listed one per line after a tab.
			var plural = strategyNames.Count > 1;
			var decision = MessageBox.Show(this, String.Format("{0} is currently in use by {1}.\nModifying the price model with {2} enabled might render {2} unstable.\nWould you like to continue?\nStrategies:\n\t{3}", instrument.ShortDescription, plural ? "enabled strategies" : "an enabled strategy", plural ? "them" : "it", String.Join("\n\t", strategyNames)), "Price Model", MessageBoxButtons.YesNo);
			return decision == DialogResult.Yes;
		}

		#region Windows Form Designer generated code
		IContainer components;
		MenuStrip mnuMain;
		ToolStripMenuItem windowToolStripMenuItem;
		ToolStripMenuItem renameToolStripMenuItem;
		ToolStripMenuItem showOrderPanelToolStripMenuItem;
		ToolStripMenuItem boldTextToolStripMenuItem;
		OrderEntry orderEntry1;
		ToolStripTextBox txtRename;
		Panel pnlOrderDude;
		ToolStripMenuItem largeTextToolStripMenuItem;
		DataGridViewThrottledPaint dgvInstruments;
		BindingSource instrumentListFormItemBindingSource;
		ContextMenuStrip mnuInstrumentContext;
		ToolStripMenuItem unsubscribeToolStripMenuItem;
		ToolStripMenuItem marketDepthToolStripMenuItem;
		ToolStripMenuItem optionsSheetPrinterToolStripMenuItem;
		ToolStripMenuItem instrumentManagerToolStripMenuItem;
		ToolStripMenuItem conditionalFormulaFilteringToolStripMenuItem;
		ToolStripMenuItem removeConditionalFormulaFiltersToolStripMenuItem;
		ToolStripMenuItem editSpreadToolStripMenuItem;
		DataGridViewTextBoxColumn descriptionDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn typeDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn sourceDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn callPutDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn strikeDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn statusDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn workingBidQuantityDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn bidQuantityDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn bidDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn askDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn askQuantityDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn workingAskQuantityDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn lastDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn lastQuantityDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn settleDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn changeDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn priceIncrementDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn volumeDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn expiryDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn impliedVolatilityDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn deltaDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn gammaDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn vegaDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn thetaDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn rhoDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn priceModelDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn highDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn lowDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn openDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn highLimitDataGridViewTextBoxColumn;
		DataGridViewTextBoxColumn lowLimitDataGridViewTextBoxColumn;

		/// <summary>
		/// Builds the layout: the menu strip on top and a fill panel holding the grid, which fills,
		/// and the order panel, docked on top. The greek, high/low, open, limit, price-model,
		/// volume and increment columns start hidden, Remove Conditional Formula Filters starts
		/// disabled and Show Order Panel starts checked.
		/// </summary>
		void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Windows.Forms.Panel panel1;
			System.Windows.Forms.DataGridViewCellStyle columnHeaderStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle defaultCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle rowHeaderStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle expiryStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle impliedVolatilityStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle deltaStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle gammaStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle vegaStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle thetaStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle rhoStyle = new System.Windows.Forms.DataGridViewCellStyle();
			this.dgvInstruments = new BRINENOR.GK3.Controls.DataGridViewThrottledPaint();
			this.descriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.typeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.sourceDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.callPutDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.strikeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.statusDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.workingBidQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.bidQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.bidDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.askDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.askQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.workingAskQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.lastDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.lastQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.settleDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.changeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.priceIncrementDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.volumeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.expiryDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.impliedVolatilityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.deltaDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.gammaDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.vegaDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.thetaDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.rhoDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.priceModelDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.highDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.lowDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.openDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.highLimitDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.lowLimitDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.instrumentListFormItemBindingSource = new System.Windows.Forms.BindingSource(this.components);
			this.pnlOrderDude = new System.Windows.Forms.Panel();
			this.orderEntry1 = new BRINENOR.GK3.Controls.OrderEntry();
			this.mnuMain = new System.Windows.Forms.MenuStrip();
			this.windowToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.renameToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.txtRename = new System.Windows.Forms.ToolStripTextBox();
			this.boldTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.largeTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showOrderPanelToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.marketDepthToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.optionsSheetPrinterToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.instrumentManagerToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.conditionalFormulaFilteringToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.removeConditionalFormulaFiltersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.mnuInstrumentContext = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.editSpreadToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.unsubscribeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			panel1 = new System.Windows.Forms.Panel();
			System.Windows.Forms.ToolStripSeparator toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
			System.Windows.Forms.ToolStripSeparator toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.dgvInstruments)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.instrumentListFormItemBindingSource)).BeginInit();
			this.pnlOrderDude.SuspendLayout();
			this.mnuMain.SuspendLayout();
			this.mnuInstrumentContext.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			panel1.Controls.Add(this.dgvInstruments);
			panel1.Controls.Add(this.pnlOrderDude);
			panel1.Dock = System.Windows.Forms.DockStyle.Fill;
			panel1.Location = new System.Drawing.Point(0, 24);
			panel1.Name = "panel1";
			panel1.Padding = new System.Windows.Forms.Padding(10, 10, 10, 0);
			panel1.Size = new System.Drawing.Size(1276, 488);
			panel1.TabIndex = 2007;
			// 
			// dgvInstruments
			// 
			this.dgvInstruments.AllowUserToAddRows = false;
			this.dgvInstruments.AllowUserToDeleteRows = false;
			this.dgvInstruments.AllowUserToOrderColumns = true;
			this.dgvInstruments.AllowUserToResizeRows = false;
			this.dgvInstruments.AutoGenerateColumns = false;
			this.dgvInstruments.BackgroundColor = System.Drawing.Color.Gainsboro;
			columnHeaderStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			columnHeaderStyle.BackColor = System.Drawing.SystemColors.Control;
			columnHeaderStyle.Font = new System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			columnHeaderStyle.ForeColor = System.Drawing.SystemColors.WindowText;
			columnHeaderStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			columnHeaderStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			columnHeaderStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.dgvInstruments.ColumnHeadersDefaultCellStyle = columnHeaderStyle;
			this.dgvInstruments.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dgvInstruments.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
				this.descriptionDataGridViewTextBoxColumn,
				this.typeDataGridViewTextBoxColumn,
				this.sourceDataGridViewTextBoxColumn,
				this.callPutDataGridViewTextBoxColumn,
				this.strikeDataGridViewTextBoxColumn,
				this.statusDataGridViewTextBoxColumn,
				this.workingBidQuantityDataGridViewTextBoxColumn,
				this.bidQuantityDataGridViewTextBoxColumn,
				this.bidDataGridViewTextBoxColumn,
				this.askDataGridViewTextBoxColumn,
				this.askQuantityDataGridViewTextBoxColumn,
				this.workingAskQuantityDataGridViewTextBoxColumn,
				this.lastDataGridViewTextBoxColumn,
				this.lastQuantityDataGridViewTextBoxColumn,
				this.settleDataGridViewTextBoxColumn,
				this.changeDataGridViewTextBoxColumn,
				this.priceIncrementDataGridViewTextBoxColumn,
				this.volumeDataGridViewTextBoxColumn,
				this.expiryDataGridViewTextBoxColumn,
				this.impliedVolatilityDataGridViewTextBoxColumn,
				this.deltaDataGridViewTextBoxColumn,
				this.gammaDataGridViewTextBoxColumn,
				this.vegaDataGridViewTextBoxColumn,
				this.thetaDataGridViewTextBoxColumn,
				this.rhoDataGridViewTextBoxColumn,
				this.priceModelDataGridViewTextBoxColumn,
				this.highDataGridViewTextBoxColumn,
				this.lowDataGridViewTextBoxColumn,
				this.openDataGridViewTextBoxColumn,
				this.highLimitDataGridViewTextBoxColumn,
				this.lowLimitDataGridViewTextBoxColumn});
			this.dgvInstruments.DataSource = this.instrumentListFormItemBindingSource;
			defaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			defaultCellStyle.BackColor = System.Drawing.SystemColors.Window;
			defaultCellStyle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			defaultCellStyle.ForeColor = System.Drawing.SystemColors.ControlText;
			defaultCellStyle.SelectionBackColor = System.Drawing.Color.Khaki;
			defaultCellStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			defaultCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.dgvInstruments.DefaultCellStyle = defaultCellStyle;
			this.dgvInstruments.Dock = System.Windows.Forms.DockStyle.Fill;
			this.dgvInstruments.GridColor = System.Drawing.Color.FromArgb(240, 240, 240);
			this.dgvInstruments.Location = new System.Drawing.Point(10, 122);
			this.dgvInstruments.Name = "dgvInstruments";
			this.dgvInstruments.ReadOnly = true;
			rowHeaderStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			rowHeaderStyle.BackColor = System.Drawing.SystemColors.Control;
			rowHeaderStyle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			rowHeaderStyle.ForeColor = System.Drawing.SystemColors.WindowText;
			rowHeaderStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			rowHeaderStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			rowHeaderStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.dgvInstruments.RowHeadersDefaultCellStyle = rowHeaderStyle;
			this.dgvInstruments.RowHeadersVisible = false;
			this.dgvInstruments.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.dgvInstruments.Size = new System.Drawing.Size(1256, 366);
			this.dgvInstruments.TabIndex = 2008;
			this.dgvInstruments.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvInstruments_CellClick);
			this.dgvInstruments.CellContextMenuStripNeeded += new System.Windows.Forms.DataGridViewCellContextMenuStripNeededEventHandler(this.dgvInstruments_CellContextMenuStripNeeded);
			this.dgvInstruments.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvInstruments_CellDoubleClick);
			this.dgvInstruments.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dgvInstruments_CellFormatting);
			this.dgvInstruments.SelectionChanged += new System.EventHandler(this.dgvInstruments_SelectionChanged);
			// 
			// descriptionDataGridViewTextBoxColumn
			// 
			this.descriptionDataGridViewTextBoxColumn.DataPropertyName = "Description";
			this.descriptionDataGridViewTextBoxColumn.HeaderText = "Description";
			this.descriptionDataGridViewTextBoxColumn.Name = "descriptionDataGridViewTextBoxColumn";
			this.descriptionDataGridViewTextBoxColumn.ReadOnly = true;
			this.descriptionDataGridViewTextBoxColumn.Width = 131;
			// 
			// typeDataGridViewTextBoxColumn
			// 
			this.typeDataGridViewTextBoxColumn.DataPropertyName = "Type";
			this.typeDataGridViewTextBoxColumn.HeaderText = "Type";
			this.typeDataGridViewTextBoxColumn.Name = "typeDataGridViewTextBoxColumn";
			this.typeDataGridViewTextBoxColumn.ReadOnly = true;
			this.typeDataGridViewTextBoxColumn.Width = 60;
			// 
			// sourceDataGridViewTextBoxColumn
			// 
			this.sourceDataGridViewTextBoxColumn.DataPropertyName = "Source";
			this.sourceDataGridViewTextBoxColumn.HeaderText = "Source";
			this.sourceDataGridViewTextBoxColumn.Name = "sourceDataGridViewTextBoxColumn";
			this.sourceDataGridViewTextBoxColumn.ReadOnly = true;
			this.sourceDataGridViewTextBoxColumn.Width = 60;
			// 
			// callPutDataGridViewTextBoxColumn
			// 
			this.callPutDataGridViewTextBoxColumn.DataPropertyName = "CallPut";
			this.callPutDataGridViewTextBoxColumn.HeaderText = "Call/Put";
			this.callPutDataGridViewTextBoxColumn.Name = "callPutDataGridViewTextBoxColumn";
			this.callPutDataGridViewTextBoxColumn.ReadOnly = true;
			this.callPutDataGridViewTextBoxColumn.Width = 60;
			// 
			// strikeDataGridViewTextBoxColumn
			// 
			this.strikeDataGridViewTextBoxColumn.DataPropertyName = "Strike";
			this.strikeDataGridViewTextBoxColumn.HeaderText = "Strike";
			this.strikeDataGridViewTextBoxColumn.Name = "strikeDataGridViewTextBoxColumn";
			this.strikeDataGridViewTextBoxColumn.ReadOnly = true;
			this.strikeDataGridViewTextBoxColumn.Width = 60;
			// 
			// statusDataGridViewTextBoxColumn
			// 
			this.statusDataGridViewTextBoxColumn.DataPropertyName = "Status";
			this.statusDataGridViewTextBoxColumn.HeaderText = "Status";
			this.statusDataGridViewTextBoxColumn.Name = "statusDataGridViewTextBoxColumn";
			this.statusDataGridViewTextBoxColumn.ReadOnly = true;
			this.statusDataGridViewTextBoxColumn.Width = 60;
			// 
			// workingBidQuantityDataGridViewTextBoxColumn
			// 
			this.workingBidQuantityDataGridViewTextBoxColumn.DataPropertyName = "WorkingBidQuantity";
			this.workingBidQuantityDataGridViewTextBoxColumn.HeaderText = "Buy Wrk";
			this.workingBidQuantityDataGridViewTextBoxColumn.Name = "workingBidQuantityDataGridViewTextBoxColumn";
			this.workingBidQuantityDataGridViewTextBoxColumn.ReadOnly = true;
			this.workingBidQuantityDataGridViewTextBoxColumn.Width = 60;
			// 
			// bidQuantityDataGridViewTextBoxColumn
			// 
			this.bidQuantityDataGridViewTextBoxColumn.DataPropertyName = "BidQuantity";
			this.bidQuantityDataGridViewTextBoxColumn.HeaderText = "Bid Qty";
			this.bidQuantityDataGridViewTextBoxColumn.Name = "bidQuantityDataGridViewTextBoxColumn";
			this.bidQuantityDataGridViewTextBoxColumn.ReadOnly = true;
			this.bidQuantityDataGridViewTextBoxColumn.Width = 60;
			// 
			// bidDataGridViewTextBoxColumn
			// 
			this.bidDataGridViewTextBoxColumn.DataPropertyName = "Bid";
			this.bidDataGridViewTextBoxColumn.HeaderText = "Bid";
			this.bidDataGridViewTextBoxColumn.Name = "bidDataGridViewTextBoxColumn";
			this.bidDataGridViewTextBoxColumn.ReadOnly = true;
			this.bidDataGridViewTextBoxColumn.Width = 60;
			// 
			// askDataGridViewTextBoxColumn
			// 
			this.askDataGridViewTextBoxColumn.DataPropertyName = "Ask";
			this.askDataGridViewTextBoxColumn.HeaderText = "Ask";
			this.askDataGridViewTextBoxColumn.Name = "askDataGridViewTextBoxColumn";
			this.askDataGridViewTextBoxColumn.ReadOnly = true;
			this.askDataGridViewTextBoxColumn.Width = 60;
			// 
			// askQuantityDataGridViewTextBoxColumn
			// 
			this.askQuantityDataGridViewTextBoxColumn.DataPropertyName = "AskQuantity";
			this.askQuantityDataGridViewTextBoxColumn.HeaderText = "Ask Qty";
			this.askQuantityDataGridViewTextBoxColumn.Name = "askQuantityDataGridViewTextBoxColumn";
			this.askQuantityDataGridViewTextBoxColumn.ReadOnly = true;
			this.askQuantityDataGridViewTextBoxColumn.Width = 60;
			// 
			// workingAskQuantityDataGridViewTextBoxColumn
			// 
			this.workingAskQuantityDataGridViewTextBoxColumn.DataPropertyName = "WorkingAskQuantity";
			this.workingAskQuantityDataGridViewTextBoxColumn.HeaderText = "Sell Wrk";
			this.workingAskQuantityDataGridViewTextBoxColumn.Name = "workingAskQuantityDataGridViewTextBoxColumn";
			this.workingAskQuantityDataGridViewTextBoxColumn.ReadOnly = true;
			this.workingAskQuantityDataGridViewTextBoxColumn.Width = 60;
			// 
			// lastDataGridViewTextBoxColumn
			// 
			this.lastDataGridViewTextBoxColumn.DataPropertyName = "Last";
			this.lastDataGridViewTextBoxColumn.HeaderText = "Last";
			this.lastDataGridViewTextBoxColumn.Name = "lastDataGridViewTextBoxColumn";
			this.lastDataGridViewTextBoxColumn.ReadOnly = true;
			this.lastDataGridViewTextBoxColumn.Width = 60;
			// 
			// lastQuantityDataGridViewTextBoxColumn
			// 
			this.lastQuantityDataGridViewTextBoxColumn.DataPropertyName = "LastQuantity";
			this.lastQuantityDataGridViewTextBoxColumn.HeaderText = "Last Qty";
			this.lastQuantityDataGridViewTextBoxColumn.Name = "lastQuantityDataGridViewTextBoxColumn";
			this.lastQuantityDataGridViewTextBoxColumn.ReadOnly = true;
			this.lastQuantityDataGridViewTextBoxColumn.Width = 60;
			// 
			// settleDataGridViewTextBoxColumn
			// 
			this.settleDataGridViewTextBoxColumn.DataPropertyName = "Settle";
			this.settleDataGridViewTextBoxColumn.HeaderText = "Settle";
			this.settleDataGridViewTextBoxColumn.Name = "settleDataGridViewTextBoxColumn";
			this.settleDataGridViewTextBoxColumn.ReadOnly = true;
			this.settleDataGridViewTextBoxColumn.Width = 60;
			// 
			// changeDataGridViewTextBoxColumn
			// 
			this.changeDataGridViewTextBoxColumn.DataPropertyName = "Change";
			this.changeDataGridViewTextBoxColumn.HeaderText = "Change";
			this.changeDataGridViewTextBoxColumn.Name = "changeDataGridViewTextBoxColumn";
			this.changeDataGridViewTextBoxColumn.ReadOnly = true;
			this.changeDataGridViewTextBoxColumn.Width = 60;
			// 
			// priceIncrementDataGridViewTextBoxColumn
			// 
			this.priceIncrementDataGridViewTextBoxColumn.DataPropertyName = "PriceIncrement";
			this.priceIncrementDataGridViewTextBoxColumn.HeaderText = "Price Increment";
			this.priceIncrementDataGridViewTextBoxColumn.Name = "priceIncrementDataGridViewTextBoxColumn";
			this.priceIncrementDataGridViewTextBoxColumn.ReadOnly = true;
			this.priceIncrementDataGridViewTextBoxColumn.Visible = false;
			// 
			// volumeDataGridViewTextBoxColumn
			// 
			this.volumeDataGridViewTextBoxColumn.DataPropertyName = "Volume";
			this.volumeDataGridViewTextBoxColumn.HeaderText = "Volume";
			this.volumeDataGridViewTextBoxColumn.Name = "volumeDataGridViewTextBoxColumn";
			this.volumeDataGridViewTextBoxColumn.ReadOnly = true;
			this.volumeDataGridViewTextBoxColumn.Visible = false;
			// 
			// expiryDataGridViewTextBoxColumn
			// 
			this.expiryDataGridViewTextBoxColumn.DataPropertyName = "Expiry";
			expiryStyle.Format = "MM/dd/yyyy";
			this.expiryDataGridViewTextBoxColumn.DefaultCellStyle = expiryStyle;
			this.expiryDataGridViewTextBoxColumn.HeaderText = "Expiry";
			this.expiryDataGridViewTextBoxColumn.Name = "expiryDataGridViewTextBoxColumn";
			this.expiryDataGridViewTextBoxColumn.ReadOnly = true;
			this.expiryDataGridViewTextBoxColumn.Width = 83;
			// 
			// impliedVolatilityDataGridViewTextBoxColumn
			// 
			this.impliedVolatilityDataGridViewTextBoxColumn.DataPropertyName = "ImpliedVolatility";
			impliedVolatilityStyle.Format = "P3";
			this.impliedVolatilityDataGridViewTextBoxColumn.DefaultCellStyle = impliedVolatilityStyle;
			this.impliedVolatilityDataGridViewTextBoxColumn.HeaderText = "Imp Vol";
			this.impliedVolatilityDataGridViewTextBoxColumn.Name = "impliedVolatilityDataGridViewTextBoxColumn";
			this.impliedVolatilityDataGridViewTextBoxColumn.ReadOnly = true;
			this.impliedVolatilityDataGridViewTextBoxColumn.Visible = false;
			this.impliedVolatilityDataGridViewTextBoxColumn.Width = 87;
			// 
			// deltaDataGridViewTextBoxColumn
			// 
			this.deltaDataGridViewTextBoxColumn.DataPropertyName = "Delta";
			deltaStyle.Format = "N3";
			this.deltaDataGridViewTextBoxColumn.DefaultCellStyle = deltaStyle;
			this.deltaDataGridViewTextBoxColumn.HeaderText = "Delta";
			this.deltaDataGridViewTextBoxColumn.Name = "deltaDataGridViewTextBoxColumn";
			this.deltaDataGridViewTextBoxColumn.ReadOnly = true;
			this.deltaDataGridViewTextBoxColumn.Visible = false;
			this.deltaDataGridViewTextBoxColumn.Width = 60;
			// 
			// gammaDataGridViewTextBoxColumn
			// 
			this.gammaDataGridViewTextBoxColumn.DataPropertyName = "Gamma";
			gammaStyle.Format = "N3";
			this.gammaDataGridViewTextBoxColumn.DefaultCellStyle = gammaStyle;
			this.gammaDataGridViewTextBoxColumn.HeaderText = "Gamma";
			this.gammaDataGridViewTextBoxColumn.Name = "gammaDataGridViewTextBoxColumn";
			this.gammaDataGridViewTextBoxColumn.ReadOnly = true;
			this.gammaDataGridViewTextBoxColumn.Visible = false;
			this.gammaDataGridViewTextBoxColumn.Width = 60;
			// 
			// vegaDataGridViewTextBoxColumn
			// 
			this.vegaDataGridViewTextBoxColumn.DataPropertyName = "Vega";
			vegaStyle.Format = "N3";
			this.vegaDataGridViewTextBoxColumn.DefaultCellStyle = vegaStyle;
			this.vegaDataGridViewTextBoxColumn.HeaderText = "Vega";
			this.vegaDataGridViewTextBoxColumn.Name = "vegaDataGridViewTextBoxColumn";
			this.vegaDataGridViewTextBoxColumn.ReadOnly = true;
			this.vegaDataGridViewTextBoxColumn.Visible = false;
			this.vegaDataGridViewTextBoxColumn.Width = 60;
			// 
			// thetaDataGridViewTextBoxColumn
			// 
			this.thetaDataGridViewTextBoxColumn.DataPropertyName = "Theta";
			thetaStyle.Format = "N3";
			this.thetaDataGridViewTextBoxColumn.DefaultCellStyle = thetaStyle;
			this.thetaDataGridViewTextBoxColumn.HeaderText = "Theta";
			this.thetaDataGridViewTextBoxColumn.Name = "thetaDataGridViewTextBoxColumn";
			this.thetaDataGridViewTextBoxColumn.ReadOnly = true;
			this.thetaDataGridViewTextBoxColumn.Visible = false;
			this.thetaDataGridViewTextBoxColumn.Width = 60;
			// 
			// rhoDataGridViewTextBoxColumn
			// 
			this.rhoDataGridViewTextBoxColumn.DataPropertyName = "Rho";
			rhoStyle.Format = "N3";
			this.rhoDataGridViewTextBoxColumn.DefaultCellStyle = rhoStyle;
			this.rhoDataGridViewTextBoxColumn.HeaderText = "Rho";
			this.rhoDataGridViewTextBoxColumn.Name = "rhoDataGridViewTextBoxColumn";
			this.rhoDataGridViewTextBoxColumn.ReadOnly = true;
			this.rhoDataGridViewTextBoxColumn.Visible = false;
			this.rhoDataGridViewTextBoxColumn.Width = 60;
			// 
			// priceModelDataGridViewTextBoxColumn
			// 
			this.priceModelDataGridViewTextBoxColumn.DataPropertyName = "PriceModel";
			this.priceModelDataGridViewTextBoxColumn.HeaderText = "Price Model";
			this.priceModelDataGridViewTextBoxColumn.Name = "priceModelDataGridViewTextBoxColumn";
			this.priceModelDataGridViewTextBoxColumn.ReadOnly = true;
			this.priceModelDataGridViewTextBoxColumn.Visible = false;
			// 
			// highDataGridViewTextBoxColumn
			// 
			this.highDataGridViewTextBoxColumn.DataPropertyName = "High";
			this.highDataGridViewTextBoxColumn.HeaderText = "High";
			this.highDataGridViewTextBoxColumn.Name = "highDataGridViewTextBoxColumn";
			this.highDataGridViewTextBoxColumn.ReadOnly = true;
			this.highDataGridViewTextBoxColumn.Visible = false;
			this.highDataGridViewTextBoxColumn.Width = 60;
			// 
			// lowDataGridViewTextBoxColumn
			// 
			this.lowDataGridViewTextBoxColumn.DataPropertyName = "Low";
			this.lowDataGridViewTextBoxColumn.HeaderText = "Low";
			this.lowDataGridViewTextBoxColumn.Name = "lowDataGridViewTextBoxColumn";
			this.lowDataGridViewTextBoxColumn.ReadOnly = true;
			this.lowDataGridViewTextBoxColumn.Visible = false;
			this.lowDataGridViewTextBoxColumn.Width = 60;
			// 
			// openDataGridViewTextBoxColumn
			// 
			this.openDataGridViewTextBoxColumn.DataPropertyName = "Open";
			this.openDataGridViewTextBoxColumn.HeaderText = "Open";
			this.openDataGridViewTextBoxColumn.Name = "openDataGridViewTextBoxColumn";
			this.openDataGridViewTextBoxColumn.ReadOnly = true;
			this.openDataGridViewTextBoxColumn.Visible = false;
			this.openDataGridViewTextBoxColumn.Width = 60;
			// 
			// highLimitDataGridViewTextBoxColumn
			// 
			this.highLimitDataGridViewTextBoxColumn.DataPropertyName = "HighLimit";
			this.highLimitDataGridViewTextBoxColumn.HeaderText = "High Limit";
			this.highLimitDataGridViewTextBoxColumn.Name = "highLimitDataGridViewTextBoxColumn";
			this.highLimitDataGridViewTextBoxColumn.ReadOnly = true;
			this.highLimitDataGridViewTextBoxColumn.Visible = false;
			this.highLimitDataGridViewTextBoxColumn.Width = 60;
			// 
			// lowLimitDataGridViewTextBoxColumn
			// 
			this.lowLimitDataGridViewTextBoxColumn.DataPropertyName = "LowLimit";
			this.lowLimitDataGridViewTextBoxColumn.HeaderText = "Low Limit";
			this.lowLimitDataGridViewTextBoxColumn.Name = "lowLimitDataGridViewTextBoxColumn";
			this.lowLimitDataGridViewTextBoxColumn.ReadOnly = true;
			this.lowLimitDataGridViewTextBoxColumn.Visible = false;
			this.lowLimitDataGridViewTextBoxColumn.Width = 60;
			// 
			// instrumentListFormItemBindingSource
			// 
			this.instrumentListFormItemBindingSource.DataSource = typeof(InstrumentListFormItem);
			// 
			// pnlOrderDude
			// 
			this.pnlOrderDude.Controls.Add(this.orderEntry1);
			this.pnlOrderDude.Dock = System.Windows.Forms.DockStyle.Top;
			this.pnlOrderDude.Location = new System.Drawing.Point(10, 10);
			this.pnlOrderDude.Name = "pnlOrderDude";
			this.pnlOrderDude.Padding = new System.Windows.Forms.Padding(0, 0, 0, 10);
			this.pnlOrderDude.Size = new System.Drawing.Size(1256, 112);
			this.pnlOrderDude.TabIndex = 2007;
			// 
			// orderEntry1
			// 
			this.orderEntry1.BackColor = System.Drawing.Color.Gainsboro;
			this.orderEntry1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.orderEntry1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.orderEntry1.GreekModel = BRINENOR.CALRAREN.Enumeration.GreekModel.Black76;
			this.orderEntry1.IsPriceExponentModifiable = true;
			this.orderEntry1.Location = new System.Drawing.Point(0, 0);
			this.orderEntry1.Name = "orderEntry1";
			this.orderEntry1.PriceDisplayMode = BRINENOR.GK3.Enumeration.PriceDisplayMode.Native;
			this.orderEntry1.Quantity = 0u;
			this.orderEntry1.Size = new System.Drawing.Size(1256, 102);
			this.orderEntry1.TabIndex = 2006;
			this.orderEntry1.PriceExponentIncremented += new System.EventHandler(this.orderEntry1_PriceExponentIncremented);
			this.orderEntry1.PriceExponentDecremented += new System.EventHandler(this.orderEntry1_PriceExponentDecremented);
			this.orderEntry1.RateChanged += new System.EventHandler(this.orderEntry1_RateChanged);
			this.orderEntry1.YieldChanged += new System.EventHandler(this.orderEntry1_YieldChanged);
			this.orderEntry1.SelectedAccountChanged += new System.EventHandler(this.orderEntry1_SelectedAccountChanged);
			// 
			// toolStripSeparator1
			// 
			toolStripSeparator1.Name = "toolStripSeparator1";
			toolStripSeparator1.Size = new System.Drawing.Size(260, 6);
			// 
			// toolStripSeparator2
			// 
			toolStripSeparator2.Name = "toolStripSeparator2";
			toolStripSeparator2.Size = new System.Drawing.Size(260, 6);
			// 
			// mnuMain
			// 
			this.mnuMain.BackColor = System.Drawing.SystemColors.ControlLight;
			this.mnuMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.windowToolStripMenuItem});
			this.mnuMain.Location = new System.Drawing.Point(0, 0);
			this.mnuMain.Name = "mnuMain";
			this.mnuMain.Size = new System.Drawing.Size(1276, 24);
			this.mnuMain.TabIndex = 2001;
			this.mnuMain.Text = "menuStrip1";
			// 
			// windowToolStripMenuItem
			// 
			this.windowToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.renameToolStripMenuItem,
				this.boldTextToolStripMenuItem,
				this.largeTextToolStripMenuItem,
				this.showOrderPanelToolStripMenuItem,
				toolStripSeparator1,
				this.marketDepthToolStripMenuItem,
				this.optionsSheetPrinterToolStripMenuItem,
				this.instrumentManagerToolStripMenuItem,
				toolStripSeparator2,
				this.conditionalFormulaFilteringToolStripMenuItem,
				this.removeConditionalFormulaFiltersToolStripMenuItem});
			this.windowToolStripMenuItem.Name = "windowToolStripMenuItem";
			this.windowToolStripMenuItem.Size = new System.Drawing.Size(63, 20);
			this.windowToolStripMenuItem.Text = "&Window";
			// 
			// renameToolStripMenuItem
			// 
			this.renameToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.txtRename});
			this.renameToolStripMenuItem.Name = "renameToolStripMenuItem";
			this.renameToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.renameToolStripMenuItem.Text = "Rename";
			// 
			// txtRename
			// 
			this.txtRename.Name = "txtRename";
			this.txtRename.Size = new System.Drawing.Size(100, 23);
			this.txtRename.TextChanged += new System.EventHandler(this.txtRename_TextChanged);
			// 
			// boldTextToolStripMenuItem
			// 
			this.boldTextToolStripMenuItem.CheckOnClick = true;
			this.boldTextToolStripMenuItem.Name = "boldTextToolStripMenuItem";
			this.boldTextToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.boldTextToolStripMenuItem.Text = "Bold Text";
			this.boldTextToolStripMenuItem.CheckedChanged += new System.EventHandler(this.boldTextToolStripMenuItem_CheckedChanged);
			// 
			// largeTextToolStripMenuItem
			// 
			this.largeTextToolStripMenuItem.CheckOnClick = true;
			this.largeTextToolStripMenuItem.Name = "largeTextToolStripMenuItem";
			this.largeTextToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.largeTextToolStripMenuItem.Text = "Large Text";
			this.largeTextToolStripMenuItem.CheckedChanged += new System.EventHandler(this.largeTextToolStripMenuItem_CheckedChanged);
			// 
			// showOrderPanelToolStripMenuItem
			// 
			this.showOrderPanelToolStripMenuItem.Checked = true;
			this.showOrderPanelToolStripMenuItem.CheckOnClick = true;
			this.showOrderPanelToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.showOrderPanelToolStripMenuItem.Name = "showOrderPanelToolStripMenuItem";
			this.showOrderPanelToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.showOrderPanelToolStripMenuItem.Text = "Show Order Panel";
			this.showOrderPanelToolStripMenuItem.CheckedChanged += new System.EventHandler(this.showOrderPanelToolStripMenuItem_CheckedChanged);
			// 
			// marketDepthToolStripMenuItem
			// 
			this.marketDepthToolStripMenuItem.Name = "marketDepthToolStripMenuItem";
			this.marketDepthToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.marketDepthToolStripMenuItem.Text = "Market Depth";
			this.marketDepthToolStripMenuItem.Click += new System.EventHandler(this.marketDepthToolStripMenuItem_Click);
			// 
			// optionsSheetPrinterToolStripMenuItem
			// 
			this.optionsSheetPrinterToolStripMenuItem.Name = "optionsSheetPrinterToolStripMenuItem";
			this.optionsSheetPrinterToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.optionsSheetPrinterToolStripMenuItem.Text = "Options Sheet Printer";
			this.optionsSheetPrinterToolStripMenuItem.Click += new System.EventHandler(this.optionsSheetPrinterToolStripMenuItem_Click);
			// 
			// instrumentManagerToolStripMenuItem
			// 
			this.instrumentManagerToolStripMenuItem.Name = "instrumentManagerToolStripMenuItem";
			this.instrumentManagerToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.instrumentManagerToolStripMenuItem.Text = "Instrument Manager";
			this.instrumentManagerToolStripMenuItem.Click += new System.EventHandler(this.instrumentManagerToolStripMenuItem_Click);
			// 
			// conditionalFormulaFilteringToolStripMenuItem
			// 
			this.conditionalFormulaFilteringToolStripMenuItem.Name = "conditionalFormulaFilteringToolStripMenuItem";
			this.conditionalFormulaFilteringToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.conditionalFormulaFilteringToolStripMenuItem.Text = "Conditional Formula Filtering";
			this.conditionalFormulaFilteringToolStripMenuItem.Click += new System.EventHandler(this.conditionalFormulaFilteringToolStripMenuItem_Click);
			// 
			// removeConditionalFormulaFiltersToolStripMenuItem
			// 
			this.removeConditionalFormulaFiltersToolStripMenuItem.Enabled = false;
			this.removeConditionalFormulaFiltersToolStripMenuItem.Name = "removeConditionalFormulaFiltersToolStripMenuItem";
			this.removeConditionalFormulaFiltersToolStripMenuItem.Size = new System.Drawing.Size(263, 22);
			this.removeConditionalFormulaFiltersToolStripMenuItem.Text = "Remove Conditional Formula Filters";
			this.removeConditionalFormulaFiltersToolStripMenuItem.Click += new System.EventHandler(this.removeConditionalFormulaFiltersToolStripMenuItem_Click);
			// 
			// mnuInstrumentContext
			// 
			this.mnuInstrumentContext.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.editSpreadToolStripMenuItem,
				this.unsubscribeToolStripMenuItem});
			this.mnuInstrumentContext.Name = "mnuInstrumentContext";
			this.mnuInstrumentContext.Size = new System.Drawing.Size(140, 48);
			// 
			// editSpreadToolStripMenuItem
			// 
			this.editSpreadToolStripMenuItem.Name = "editSpreadToolStripMenuItem";
			this.editSpreadToolStripMenuItem.Size = new System.Drawing.Size(139, 22);
			this.editSpreadToolStripMenuItem.Text = "Edit Spread";
			this.editSpreadToolStripMenuItem.Click += new System.EventHandler(this.editSpreadToolStripMenuItem_Click);
			// 
			// unsubscribeToolStripMenuItem
			// 
			this.unsubscribeToolStripMenuItem.Name = "unsubscribeToolStripMenuItem";
			this.unsubscribeToolStripMenuItem.Size = new System.Drawing.Size(139, 22);
			this.unsubscribeToolStripMenuItem.Text = "Unsubscribe";
			this.unsubscribeToolStripMenuItem.Click += new System.EventHandler(this.unsubscribeToolStripMenuItem_Click);
			// 
			// InstrumentListForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
			this.ClientSize = new System.Drawing.Size(1276, 522);
			this.Controls.Add(panel1);
			this.Controls.Add(this.mnuMain);
			this.MainMenuStrip = this.mnuMain;
			this.MaximumSize = new System.Drawing.Size(10000, 10000);
			this.MinimumSize = new System.Drawing.Size(1228, 300);
			this.Name = "InstrumentListForm";
			this.Padding = new System.Windows.Forms.Padding(0, 0, 0, 10);
			this.Text = "Market Window";
			this.Load += new System.EventHandler(this.InstrumentListForm_Load);
			this.TextChanged += new System.EventHandler(this.InstrumentListForm_TextChanged);
			panel1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.dgvInstruments)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.instrumentListFormItemBindingSource)).EndInit();
			this.pnlOrderDude.ResumeLayout(false);
			this.mnuMain.ResumeLayout(false);
			this.mnuMain.PerformLayout();
			this.mnuInstrumentContext.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
