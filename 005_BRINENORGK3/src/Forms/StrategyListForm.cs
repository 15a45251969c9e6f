/*
 * Shows a window's strategies as rows of a data-bound grid and lets the user enable, disable,
 * edit, clone, delete and reorder them, with an optional order-entry panel that follows the
 * selected row's instrument. Each strategy is tracked three ways: StrategyItemMap links it to its
 * row item, _underlyingSource (through the binding source) is what the grid shows and in what
 * order, and _strategies is a separate list handed to the volatility window. Changes that touch
 * strategy state go through Program.StrategyManager, and grid work triggered by strategy events
 * comes back to the UI thread through Post or BeginInvoke. The nested WItem saves the window's
 * settings and strategies to a workspace, and its Loader rebuilds the window from them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Event;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Forms
{
    [SuppressUnmanagedCodeSecurity]
    internal partial class StrategyListForm : WorkspaceForm
    {
        /// <summary>
        /// Strategies that Disable All switched off, kept so the same button can later switch only
        /// those back on; it is emptied on re-enable, when any strategy turns Enabled again, and
        /// per strategy on removal.
        /// </summary>
        readonly HashSet<StrategyBase> _strategiesDisabled = new HashSet<StrategyBase>();
        /// <summary>
        /// Maps each strategy to its grid row item; it keeps one row per strategy and gives
        /// RemoveStrategy the row to take out.
        /// </summary>
        public Dictionary<StrategyBase, StrategyListFormItem> StrategyItemMap = new Dictionary<StrategyBase, StrategyListFormItem>();
        /// <summary>
        /// Sortable list behind strategyListFormItemBindingSource; its order is the order the grid
        /// shows and the order saved to the workspace.
        /// </summary>
        private readonly SortableBindingList<StrategyListFormItem> _underlyingSource = new SortableBindingList<StrategyListFormItem>();
        private VolatilityEditForm _volWin;
        /// <summary>
        /// Strategies in the order they were added; moves within the grid reorder only the binding
        /// source, not this list, so the two orders can differ.
        /// </summary>
        private readonly BindingListWithRemoving<StrategyBase> _strategies;
        public const int FlashieDelay = 500;
        /// <summary>
        /// Instrument of the last single-row selection, used to tell whether the order entry must
        /// be reset.
        /// </summary>
        private IInstrument _lastSelectedInstrument;
        /// <summary>
        /// Font sizes for the Large Text toggle: the grid's designer size and one and a half times
        /// it.
        /// </summary>
        readonly float _smallFontSize;
        readonly float _largeFontSize;

        /// <summary>
        /// Captures this window's current state for the workspace through WItem's constructor.
        /// </summary>
        public override WorkspaceForm.WItem ToWorkspace() {
            return new WItem(this);
        }
    
        /// <summary>
        /// Step the volatility window uses to nudge values; the constructor sets 0.25 and a saved
        /// workspace may override it.
        /// </summary>
        public decimal VolatilityNudgeIncrement { get; set; }

        /// <summary>
        /// Wires the grid to its own sortable list and fixes the font sizes before any strategy is
        /// added.
        /// </summary>
        public StrategyListForm() {
            InitializeComponent();

            // Seeds the rename box with the designer title so the menu shows the current name.
            txtRename.Text = Text;

            // Reads the designer font size once; both sizes are fixed here, so toggling Large Text
            // never compounds the scale.
            _smallFontSize = DataGridView.DefaultCellStyle.Font.Size;
            _largeFontSize = _smallFontSize * 1.5f;
            _strategies = new BindingListWithRemoving<StrategyBase>();
            // The sortable list asks for a comparer per sorted property; Price columns get one
            // that follows the price display mode.
            _underlyingSource.NeedsComparer += List_NeedsComparer;
            strategyListFormItemBindingSource.DataSource = _underlyingSource;
            // A private BindingContext gives the grid its own currency manager, separate from
            // other bindings on the form.
            DataGridView.BindingContext = new BindingContext();

            orderEntry1.HideGreeksCheckBox();

            VolatilityNudgeIncrement = .25m;

            // The drag handle column is declared last but is shown first.
            reorderDataGridViewDragColumn.DisplayIndex = 0;
            // Mono writes the current cell back whenever an edit ends, edited or not, and a row's
            // status cannot be written: there the status cell is only clicked, never edited.
            if (!NativeMethods.IsWindows)
                statusDataGridViewTextBoxColumn.ReadOnly = true;
        }

        /// <summary>
        /// Besides the designer components, detaches this form from every strategy's Updated event
        /// and disposes an open volatility window.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing) {
                if (components != null)
                    components.Dispose();

                foreach (StrategyBase strategy in _strategies)
                    strategy.Updated -= Strategy_Enabled_Updated;

                if (_volWin != null)
                    _volWin.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Called when a column is sorted: Price values use a PriceComparer built from the order
        /// entry's display mode at that moment, so a sort after a mode change uses the new mode;
        /// other types keep the list's default comparison.
        /// </summary>
        void List_NeedsComparer(object sender, ComparerEventArgs e) {
            if (e.Property.PropertyType == typeof(Price))
                e.Comparer = new PriceComparer(orderEntry1.PriceDisplayMode);
        }

        /// <summary>
        /// Only item changes to CallPut matter here, because CellFormatting colours the whole row
        /// from it (Put rows grey), so every cell of that row must repaint, not just the changed
        /// one.
        /// </summary>
        private void strategyListFormItemBindingSource_ListChanged(object sender, ListChangedEventArgs e) {
            if (e.ListChangedType != ListChangedType.ItemChanged)
                return;

            PropertyDescriptor desc = e.PropertyDescriptor;
            if (desc == null)
                return;

            if (desc.Name == "CallPut")
                DataGridView.InvalidateRow(e.NewIndex);
        }

        /// <summary>
        /// Appends by inserting at the grid's current row count.
        /// </summary>
        public void AddStrategy(StrategyBase strategy) {
            InsertStrategy(strategy, DataGridView.RowCount);
        }

        /// <summary>
        /// Once the window has a handle the insert is queued to the UI thread with BeginInvoke, so
        /// any thread may call this and the row appears only after this returns; before the handle
        /// exists, as when a workspace is loading, the insert runs at once on the caller's thread.
        /// </summary>
        public void InsertStrategy(StrategyBase strategy, int atIndex) {
            if (IsHandleCreated) {
                BeginInvoke(new Action<StrategyBase, int>(DoInsertStrategy), strategy, atIndex);
                return;
            }

            DoInsertStrategy(strategy, atIndex);
        }

        /// <summary>
        /// The map entry is built by the factory passed to GetOrAdd; the factory refreshes the
        /// strategy's UI orders, builds the row item, records the strategy in _strategies, inserts
        /// the row at atIndex and subscribes to Updated, then returns the item as the map's value.
        /// </summary>
        private void DoInsertStrategy(StrategyBase strategy, int atIndex) {
            StrategyItemMap.GetOrAdd(strategy, _ => {
                strategy.UpdateUIOrders();
                var items = new StrategyListFormItem(strategy, this, components);

                _strategies.Add(strategy);
                strategyListFormItemBindingSource.Insert(atIndex, items);

                strategy.Updated += Strategy_Enabled_Updated;

                return items;
            });
        }

        /// <summary>
        /// Moves a row within this grid. atIndex is a slot counted before the removal and is
        /// adjusted through ref so a caller moving several rows can keep inserting at the returned
        /// slot. Example with rows A,B,C,D,E, dropping B then C (handled last to first) at slot 4:
        /// C goes from 2, slot becomes 3, giving A,B,D,C,E; B goes from 1, slot becomes 2, giving
        /// A,D,B,C,E, so both land before E in their old order. Returns false if the item is not in
        /// this grid.
        /// </summary>
        public bool MoveStrategy(StrategyListFormItem strategyItem, ref int atIndex) {
            int prevIndex = strategyListFormItemBindingSource.IndexOf(strategyItem);
            if (prevIndex < 0) {
                return false;
            }

            if (atIndex == prevIndex) {
                // no-op. (already at drop point.)
                return true;
            }

            if (atIndex > prevIndex) {
                // decrement by one due to the remove below.
                --atIndex;
            }

            strategyListFormItemBindingSource.RemoveAt(prevIndex);
            strategyListFormItemBindingSource.Insert(atIndex, strategyItem);

            return true;
        }

        /// <summary>
        /// Takes the strategy out of this window's lists, row and event subscription when it is
        /// present; killStrategy additionally removes it from the strategy manager, and that
        /// happens even if this window did not hold it. Moving to another window passes false so
        /// the strategy lives on.
        /// </summary>
        public void RemoveStrategy(StrategyBase strategy, bool killStrategy) {
            StrategyListFormItem item;
            if (StrategyItemMap.TryGetValue(strategy, out item)) {
                _strategies.Remove(strategy);
                strategyListFormItemBindingSource.Remove(item);
                strategy.Updated -= Strategy_Enabled_Updated;
                StrategyItemMap.Remove(strategy);
                if (_strategiesDisabled.Contains(strategy))
                    _strategiesDisabled.Remove(strategy);
            }

            if (killStrategy)
                Program.StrategyManager.Remove(strategy);
        }

        /// <summary>
        /// Runs when a strategy reports an update, on whatever thread raised it, so the work is
        /// posted to the UI thread. ResetItem announces the change on _strategies, the list the
        /// volatility window is given. Any strategy reaching Enabled reveals and enables the
        /// Disable All button, which starts hidden.
        /// </summary>
        private void Strategy_Enabled_Updated(object sender, EventArgs e) {
            this.Post(
                delegate
                    {
                        int index = _strategies.IndexOf((StrategyBase)sender);
                        if (index < 0)
                            return;

                        _strategies.ResetItem(index);
                        if (((StrategyBase)sender).Status == StrategyStatus.Enabled) {
                            disableAllToolStripMenuItem.Enabled = true;
                            disableAllToolStripMenuItem.Visible = true;
                        }
                    });

        }

        /// <summary>
        /// Builds a font from the current cell font with only the style changed, so a large font
        /// size stays large; cells and headers share it.
        /// </summary>
        private void boldTextToolStripMenuItem_CheckedChanged(object sender, EventArgs e) {
            var boldfont = new Font(DataGridView.DefaultCellStyle.Font, boldTextToolStripMenuItem.Checked ? System.Drawing.FontStyle.Bold : System.Drawing.FontStyle.Regular);
            DataGridView.DefaultCellStyle.Font = boldfont;
            DataGridView.ColumnHeadersDefaultCellStyle.Font = boldfont;
        }

        /// <summary>
        /// Scales every column width together with the font: 1.5 when turning large text on and 2/3
        /// when turning it off, so a 60 pixel column becomes 90 and then 60 again; the int cast
        /// drops any fraction. The font keeps its family and style, so Bold survives the size
        /// change. BeginUpdate and EndUpdate bracket the change so the grid repaints once.
        /// </summary>
        private void largeTextToolStripMenuItem_CheckedChanged(object sender, EventArgs e) {
            bool enabled = largeTextToolStripMenuItem.Checked;
            float fontsize = enabled ? _largeFontSize : _smallFontSize;
            float ratio = enabled ? 1.5f : (2f/3f);

            ControlUpdateHelper.BeginUpdate(DataGridView);

            foreach (DataGridViewColumn column in DataGridView.Columns)
                column.Width = (int) (column.Width*ratio);

            var cstyle = DataGridView.DefaultCellStyle;

            var cfont = cstyle.Font;
            var font = new Font(cfont.FontFamily, fontsize, cfont.Style);
            DataGridView.DefaultCellStyle.Font = font;
            DataGridView.ColumnHeadersDefaultCellStyle.Font = font;

            ControlUpdateHelper.EndUpdate(DataGridView, true);
        }

        private void showOrderPanelToolStripMenuItem_CheckedChanged(object sender, EventArgs e) {
            pnlOrderDude.Visible = showOrderPanelToolStripMenuItem.Checked;
        }

        /// <summary>
        /// Renaming through the menu box sets the window title; StrategyListForm_TextChanged writes
        /// back only when the texts differ, which stops the two handlers from calling each other
        /// endlessly.
        /// </summary>
        private void txtRename_TextChanged(object sender, EventArgs e) {
            Text = txtRename.Text;
        }

        /// <summary>
        /// Keeps at most one volatility window: a second click brings the open one forward; the
        /// FormClosed handler clears the field so the next click makes a new one.
        /// </summary>
        private void volatilityEditToolStripMenuItem_Click(object sender, EventArgs e) {
            if (_volWin != null) {
                _volWin.Activate();
                return;
            }

            _volWin = new VolatilityEditForm(_strategies, this);
            _volWin.FormClosed += VolWin_FormClosed;
            _volWin.Show();
        }

        private void VolWin_FormClosed(object sender, FormClosedEventArgs e) {
            _volWin.FormClosed -= VolWin_FormClosed;
            _volWin = null;
        }

        /// <summary>
        /// Opens an editor for the one selected strategy, but only when it is not already being
        /// edited and not Enabled. Formula strategies get the builder form; any other strategy is
        /// cast to BookStacker, and a type that is neither throws InvalidCastException. Editing is
        /// set before the form opens and is cleared only by StrategyForm_FormClosing, which also
        /// blocks deletion meanwhile.
        /// </summary>
        private void editStrategyToolStripMenuItem_Click(object sender, EventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;

            if (srows.Count != 1)
                return;

            var item = (StrategyListFormItem) srows[0].DataBoundItem;
            var strategy = item.Strategy;

            //no double-editz
            if (strategy.Editing)
                return;

            //must be disabled before we edit..
            if (strategy == null
                || strategy.Status == StrategyStatus.Enabled)
                return;

            IStrategyForm editForm;

            var formulaStrategy = strategy as FormulaStrategy;
            if (formulaStrategy != null) {
                editForm = new StrategyBuilderForm(formulaStrategy);
            }
            else {
                editForm = new BookStackerForm((BookStacker) strategy);
            }

            strategy.Editing = true;
            editForm.FormClosing += StrategyForm_FormClosing;
            editForm.Show();
        }

        /// <summary>
        /// Any result but OK discards the edit and clears Editing. On OK the edited copy is written
        /// into the original strategy, its orders refreshed and Editing cleared within one delegate
        /// given to the strategy manager, so Editing stays set until the copy is done.
        /// </summary>
        private static void StrategyForm_FormClosing(object sender, EventArgs e) {
            var form = (IStrategyForm) sender;
            var inputStrategy = form.OriginalStrategy;

            if (form.DialogResult != DialogResult.OK) {
                inputStrategy.Editing = false;
                return;
            }

            var outputStrategy = form.Strategy;

            Program.StrategyManager.SendOrExecute(() => {
                                      inputStrategy.CopyFrom(outputStrategy);
                                      inputStrategy.UpdateUIOrders();
                                      inputStrategy.Editing = false;
                                  });
        }
    
        /// <summary>
        /// Registers the window with the strategy manager at run time only; the designer also
        /// raises Load.
        /// </summary>
        private void StrategyListForm_Load(object sender, EventArgs e) {
            if (DesignMode)
                return;

            Program.StrategyManager.AddForm(this);
        }

        /// <summary>
        /// With no rows the close goes ahead and the finally block unregisters the window.
        /// Otherwise this close is always cancelled; after a Yes, the strategies are shut down on
        /// the strategy manager and the window later closes itself, reaching this handler again
        /// with an empty grid. Strategies still active are disabled and removed by
        /// strategy_StatusChanged when they reach Unknown; those already Unknown have their removal
        /// posted at once, and if all were Unknown a Close is posted after those removals.
        /// </summary>
        private void StrategyListForm_FormClosing(object sender, FormClosingEventArgs e) {
            try {
                if (strategyListFormItemBindingSource.Count == 0)
                    return;

                string message = string.Format(
                    "Closing this window will disable and delete all strategies contained within. Proceed?"
                    );

                string assemblyName = Assembly.GetExecutingAssembly().GetName().Name;

                DialogResult result = MessageBox.Show(this, message, assemblyName,
                                                      MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                                                      MessageBoxDefaultButton.Button2);
            
                e.Cancel = true;

                if (result != DialogResult.Yes)
                    return;

                //.. sanity.  UI events trigger strategies that attempt to lock while we're trying to shut down.
                var strategyItems = new StrategyListFormItem[strategyListFormItemBindingSource.Count];
                // A fixed copy of the rows, so removals during shutdown cannot alter the
                // collection being walked.
                strategyListFormItemBindingSource.CopyTo(strategyItems, 0);
            
                Program.StrategyManager.PostOrExecute(() => {
                    //close up.
                    bool removeImmediately = true;
                    foreach (StrategyListFormItem item in strategyItems) {
                        StrategyBase strategy = item.Strategy;
                    
                        //defer removal of strategy item..
                        if (strategy.Status != StrategyStatus.Unknown) {
                            strategy.StatusChanged += strategy_StatusChanged;
                            strategy.Disable("User action");
                            removeImmediately = false;
                        }
                        else {
                            this.Post(() => RemoveStrategy(strategy, true));
                        }
                    }

                    if (removeImmediately) {
                        this.Post(Close);
                    }

                    //but now removal is handled in the strategy_StatusChanged event :(
                });
            }
            finally {
                // Only a close that goes ahead, that is one with an empty grid, unregisters the
                // window.
                if (!e.Cancel)
                    Program.StrategyManager.RemoveForm(this);
            }
        }

        /// <summary>
        /// Subscribed only during shutdown. When a strategy reaches Unknown it is removed and
        /// killed and the handler detaches from it; once _strategies is empty the window closes,
        /// which passes through FormClosing with no rows.
        /// </summary>
        private void strategy_StatusChanged(object sender, EventArgs e) {
            this.Post(() => {
                var strategy = (StrategyBase) sender;
                if (strategy.Status == StrategyStatus.Unknown) {
                    RemoveStrategy(strategy, true);
                    strategy.StatusChanged -= strategy_StatusChanged;
                }

                if (_strategies.Count == 0)
                    Close();                    /*.. close up shop.*/
            });
        }

        /// <summary>
        /// The strategy manager makes the copy, given this window as the one to receive it.
        /// </summary>
        private void cloneStrategyToolStripMenuItem_Click(object sender, EventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;

            if (srows.Count != 1)
                return;

            var item = (StrategyListFormItem) srows[0].DataBoundItem;
            StrategyBase strategy = item.Strategy;

            Program.StrategyManager.Clone(strategy, this);
        }

        /// <summary>
        /// Checks every selected row first so that nothing is deleted unless all are deletable:
        /// each must have status Unknown (the message calls these disabled) and must not be open in
        /// an editor.
        /// </summary>
        private void deleteStrategyToolStripMenuItem_Click(object sender, EventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;
            if (srows.Count == 0)
                return;

            foreach (DataGridViewRow row in srows) {
                StrategyBase logicStrategy = ((StrategyListFormItem) row.DataBoundItem).Strategy;
                if (logicStrategy.Status != StrategyStatus.Unknown) {
                    MessageBox.Show(this,
                                    "You may only delete disabled strategies.",
                                    Assembly.GetExecutingAssembly().GetName().Name,
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                //cant delete -- now using it.
                if (logicStrategy.Editing) {
                    MessageBox.Show(this,
                                    "You cannot delete a strategy you are editing.",
                                    Assembly.GetExecutingAssembly().GetName().Name,
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
            }

            // The custom numeric format picks the ending from Count - 1 with
            // positive;negative;zero sections: one row gives 0 and the zero section, "strategy";
            // three rows give 2 and the first section, "strategies".
            string message = string.Format("You are about to delete {0} strateg{1:ies;;y}. Proceed?",
                                           srows.Count,
                                           srows.Count - 1);

            DialogResult result = MessageBox.Show(this, message, Assembly.GetExecutingAssembly().GetName().Name,
                             MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                             MessageBoxDefaultButton.Button2);

            if (result != DialogResult.Yes)
                return;

            //delete them
            foreach (DataGridViewRow row in srows) {
                StrategyBase strategy = ((StrategyListFormItem) row.DataBoundItem).Strategy;
                RemoveStrategy(strategy, true);
                strategy.Updated -= Strategy_Enabled_Updated;
            }
        }

        /// <summary>
        /// Menu items that act on one strategy need exactly one selected row; delete needs at least
        /// one. The order entry is reset to the instrument's last price and quantity 0 only when a
        /// different instrument is selected, so returning to the same instrument keeps what the
        /// user typed.
        /// </summary>
        private void DataGridView_SelectionChanged(object sender, EventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;

            int count = srows.Count;

            bool single = count == 1;
            bool moreThanOne = count > 0;
            cloneRangeToolStripMenuItem.Enabled = single;
            editStrategyToolStripMenuItem.Enabled = single;
            cloneStrategyToolStripMenuItem.Enabled = single;
            deleteStrategyToolStripMenuItem.Enabled = moreThanOne;
            viewStrategyToolStripMenuItem.Enabled = single;

            if (!single) {
                return;
            }

            // Under Mono the grid changes the selection while it takes away a row whose item the
            // list has already removed: that row has no item.
            var item = srows[0].DataBoundItem as StrategyListFormItem;
            IInstrument instrument = item?.Instrument;
            if (instrument == null) {
                return;
            }
            if (!ReferenceEquals(instrument, _lastSelectedInstrument)) {
                orderEntry1.SelectedInstrument = instrument;

                orderEntry1.Price = instrument.Last;
                orderEntry1.Quantity = 0;
            }

            _lastSelectedInstrument = instrument;
        }

        /// <summary>
        /// Clicking a price column copies that price into the order entry and clicking a quantity
        /// column copies that quantity; the bid and ask values are the merged ones. Other columns
        /// do nothing. The row comes from the selection, which is the clicked row because the grid
        /// selects full rows.
        /// </summary>
        private void DataGridView_CellClick(object sender, DataGridViewCellEventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;

            if (srows.Count != 1)
                return;

            var item = (StrategyListFormItem) srows[0].DataBoundItem;
            IInstrument instrument = item.Instrument;

            if (instrument == null)
                return;
        
            int column = e.ColumnIndex;
            if (column == bidDataGridViewTextBoxColumn.Index) {
                orderEntry1.Price = instrument.MergedBid;
            }
            else if (column == askDataGridViewTextBoxColumn.Index) {
                orderEntry1.Price = instrument.MergedAsk;
            }
            else if (column == lastDataGridViewTextBoxColumn.Index) {
                orderEntry1.Price = instrument.Last;
            }
            else if (column == settleDataGridViewTextBoxColumn.Index) {
                orderEntry1.Price = instrument.Settle;
            }
            else if (column == askQtyDataGridViewTextBoxColumn.Index) {
                orderEntry1.Quantity = instrument.MergedAskQuantity;
            }
            else if (column == bidQtyDataGridViewTextBoxColumn.Index) {
                orderEntry1.Quantity = instrument.MergedBidQuantity;
            }
        }

        /// <summary>
        /// Same form choice as editing, but read-only and without the Editing flag, so a strategy
        /// can be viewed while enabled, while being edited, or in several viewers at once.
        /// </summary>
        private void viewStrategyToolStripMenuItem_Click(object sender, EventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;
        
            if (srows.Count != 1)
                return;

            var item = (StrategyListFormItem) srows[0].DataBoundItem;

            StrategyBase strategy = item.Strategy;
            IStrategyForm editForm;

            var formulaStrategy = strategy as FormulaStrategy;
            if (formulaStrategy != null) {
                editForm = new StrategyBuilderForm(formulaStrategy);
            }
            else {
                editForm = new BookStackerForm(((BookStacker) strategy));
            }

            editForm.SetReadOnly();
            editForm.Show();
        }

        /// <summary>
        /// Opens modally, so this window waits until the range clone form is closed.
        /// </summary>
        private void cloneRangeToolStripMenuItem_Click(object sender, EventArgs e) {
            DataGridViewSelectedRowCollection srows = DataGridView.SelectedRows;

            if (srows.Count != 1) {
                return;
            }

            var item = (StrategyListFormItem) srows[0].DataBoundItem;
            StrategyBase strategy = item.Strategy;

            var cloneRangeForm = new RangeCloneForm(strategy, this);
            cloneRangeForm.ShowDialog(this);
        }

        /// <summary>
        /// One button with two roles. With no remembered strategies it disables all enabled ones,
        /// remembers them and turns green as a re-enable button. Otherwise it re-enables the
        /// remembered ones that are still Unknown and not being edited, forgets every remembered
        /// one whether re-enabled or not, and turns red again. The loop walks a copy because it
        /// removes from the set it reads.
        /// </summary>
        private void disableAllToolStripMenuItem_Click(object sender, EventArgs e) {
            if (_strategiesDisabled.Count == 0) {
                _strategiesDisabled.Clear();
                DisableAllStrategies();
                disableAllToolStripMenuItem.Text = "Re-enable Strategies";
                disableAllToolStripMenuItem.BackColor = Color.Green;
            }
            else {
                Program.StrategyManager.PostOrExecute(() => {
                    foreach (StrategyBase strategy in _strategiesDisabled.ToArray()) {
                        if (strategy.Status == StrategyStatus.Unknown &&
                            !strategy.Editing) {
                            strategy.Enable();
                        }
                        _strategiesDisabled.Remove(strategy);
                    }
                });
                disableAllToolStripMenuItem.Text = "Disable All";
                disableAllToolStripMenuItem.BackColor = Color.Red;
            }
        }

        /// <summary>
        /// Runs on the strategy manager; only strategies that were Enabled are disabled and
        /// remembered, and every row's strategy is subscribed.
        /// </summary>
        private void DisableAllStrategies() {
            Program.StrategyManager.PostOrExecute(() => {
                                      foreach (StrategyListFormItem strategyItem in strategyListFormItemBindingSource) {
                                          StrategyBase strategy = strategyItem.Strategy;
                                          // Each strategy is subscribed so that later status
                                          // changes keep the button label in sync. The direct call
                                          // with a null argument syncs the label for the
                                          // strategy's status once it is disabled.
                                          strategy.StatusChanged += Disable_StrategyStatusChanged;
                                          if (strategy.Status == StrategyStatus.Enabled) {
                                              strategy.Disable("User action");
                                              _strategiesDisabled.Add(strategy);
                                          }
                                          Disable_StrategyStatusChanged(strategy, null);
                                      }
                                  });
        }

        /// <summary>
        /// Keeps the Disable All label in step with statuses on the UI thread. Any strategy turning
        /// Enabled discards the remembered set and restores Disable All, since a re-enable would no
        /// longer match what was switched off. A strategy reaching Unknown turns the button green
        /// once no strategy in _strategies is Enabled.
        /// </summary>
        private void Disable_StrategyStatusChanged(object sender, EventArgs e) {
            this.Post(delegate {
                          var changed = (StrategyBase) sender;

                          //check if any strategy is enabled..
                          if (changed.Status == StrategyStatus.Enabled) {
                              _strategiesDisabled.Clear(); //clear the disabled strategy list since some strategies were actually re-enabled
                              disableAllToolStripMenuItem.Text = "Disable All";
                              disableAllToolStripMenuItem.BackColor = Color.Red;
                          }
                          if (changed.Status == StrategyStatus.Unknown) {
                              int isDisabledCount =
                                  _strategies.Where(x => x.Status == StrategyStatus.Enabled).Count();
                              if (isDisabledCount == 0) {
                                  disableAllToolStripMenuItem.Text = "Re-Enable Stategies";
                                  disableAllToolStripMenuItem.BackColor = Color.Green;
                              }
                          }
                      });
        }

        /// <summary>
        /// Colours are chosen per column, with default(Color) meaning not set. Bid side text is
        /// blue and ask side red. A cell with its own background uses it for the selection
        /// background too, so highlights stay visible on the selected row; cells without one get
        /// white, or light grey on Put rows, with a matching pale selection colour.
        /// </summary>
        private void DataGridView_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e) {
            var item = (StrategyListFormItem) DataGridView.Rows[e.RowIndex].DataBoundItem;
            if (item == null)
                return;

            Color foreColor = (default(Color)), backColor = (default(Color));
            int index = e.ColumnIndex;

            if (index == bidQtyDataGridViewTextBoxColumn.Index || index == bidVolDataGridViewTextBoxColumn.Index) 
                foreColor = Color.Blue;
            else if (index == askQtyDataGridViewTextBoxColumn.Index || index == askVolDataGridViewTextBoxColumn.Index) 
                foreColor = Color.Red;
            else if (index == theoAskDataGridViewTextBoxColumn.Index) {
                Price theoAsk = item.TheoAsk, ask = item.Ask;
                // The theo ask is highlighted only when it is valid, has a quantity, and sits at
                // or below a valid ask (or there is no valid ask). Example: ask 101 and theo ask
                // 100 gives white on red; theo ask 102 leaves plain red text.
                if (!theoAsk.IsValid || (ask.IsValid && !(theoAsk <= ask)) || (item.TheoAskQuantity == null)) {
                    (foreColor) = Color.Red;
                }
                else {
                    (foreColor) = Color.White;
                    (backColor) = Color.Red;
                }
            }
            else if (index == theoBidDataGridViewTextBoxColumn.Index) {
                Price theoBid = item.TheoBid, bid = item.Bid;
                // Mirror of the ask rule: highlighted only when the theo bid is valid, has a
                // quantity, and is at or above a valid bid (or no valid bid exists).
                if (!theoBid.IsValid || (bid.IsValid && !(theoBid >= bid)) || (item.TheoBidQuantity == null)) {
                    (foreColor) = Color.Blue;
                }
                else {
                    (foreColor) = Color.White;
                    (backColor) = Color.Blue;
                }
            }
            else if (index == bidDataGridViewTextBoxColumn.Index) {
                if (item.HighlightBid) {
                    (backColor) = Color.Blue;
                    (foreColor) = Color.White;
                }
                else {
                    (foreColor) = Color.Blue;
                }
            }
            else if (index == askDataGridViewTextBoxColumn.Index) {
                if (item.HighlightAsk) {
                    (backColor) = Color.Red;
                    (foreColor) = Color.White;
                }
                else {
                    (foreColor) = Color.Red;
                }
            }
            else if (index == nameDataGridViewTextBoxColumn.Index || index == instrumentDescriptionDataGridViewTextBoxColumn.Index) {
                // Availability true marks active rows yellow; false or unknown (null) paints the
                // name and description white on red.
                bool? instrumentAvailable = item.InstrumentAvailability;
                if (instrumentAvailable == true) {
                    if (item.Status == CheckState.Checked) //active
                        (backColor) = Color.Yellow;
                }
                else {
                    (foreColor) = Color.White;
                    (backColor) = Color.Red;
                }
            }

            DataGridViewCellStyle style = e.CellStyle;

            if (foreColor != (default(Color))) {
                style.ForeColor = foreColor;
                style.SelectionForeColor = foreColor;
            }

            Color selectionBackColor;

            if (backColor == (default(Color))) { //transparent
                if (item.CallPut == BRINENOR.CALRAREN.Enumeration.CallPut.Put) {
                    (backColor) = Color.LightGray;
                    (selectionBackColor) = Color.PaleGoldenrod;
                }
                else {
                    (backColor) = Color.White;
                    (selectionBackColor) = Color.LightGoldenrodYellow;
                }
            }
            else {
                (selectionBackColor) = backColor;
            }

            style.BackColor = (backColor);
            style.SelectionBackColor = selectionBackColor;
        }

        /// <summary>
        /// Commits the status checkbox as soon as it is clicked, so the new status is written at
        /// once instead of when the user leaves the cell, then repaints that cell.
        /// </summary>
        private void DataGridView_CellContentClick(object sender, DataGridViewCellEventArgs e) {
            if (e.ColumnIndex != statusDataGridViewTextBoxColumn.Index)
                return;

            if (DataGridView.IsCurrentCellDirty) {
                DataGridView.CommitEdit(DataGridViewDataErrorContexts.Commit);
                DataGridView.InvalidateCell(DataGridView.CurrentCell);
            }
        }

        private void DataGridView_DataError(object sender, DataGridViewDataErrorEventArgs e) {
            e.ThrowException = true; //so our .. global error handler can log it..
        }

        /// <summary>
        /// In Decimal mode the seven price columns use format "d"; any other mode clears the format
        /// so the values use their default text. Each column is repainted to show the change at
        /// once.
        /// </summary>
        private void orderEntry1_PriceDisplayModeChanged(object sender, EventArgs e) {
            bool isDecimal = orderEntry1.PriceDisplayMode == PriceDisplayMode.Decimal;
            string format = isDecimal ? "d" : null;

            var columns = new[] {
                                    askDataGridViewTextBoxColumn,
                                    bidDataGridViewTextBoxColumn,
                                    theoAskDataGridViewTextBoxColumn,
                                    theoBidDataGridViewTextBoxColumn,
                                    lastDataGridViewTextBoxColumn,
                                    settleDataGridViewTextBoxColumn,
                                    changeDataGridViewTextBoxColumn
                                };

            for (int i = 0; i < columns.Length; i++) {
                DataGridViewTextBoxColumn column = columns[i];
                column.DefaultCellStyle.Format = format;
                DataGridView.InvalidateColumn(column.Index);
            }
        }

        private void DataGridView_CellContextMenuStripNeeded(object sender, DataGridViewCellContextMenuStripNeededEventArgs e) {
        }

        /// <summary>
        /// Row index -1 is the header row, which has no item. The depth window opens for the row's
        /// instrument with the strategy's default account selected when it has one, centred on the
        /// theo ask.
        /// </summary>
        private void DataGridView_CellDoubleClick(object sender, DataGridViewCellEventArgs e) {
            if (e.RowIndex == -1)
                return;

            var item = (StrategyListFormItem) DataGridView.Rows[e.RowIndex].DataBoundItem;
            var depthForm = new InstrumentDepthForm(item.Instrument, item.Strategy.DefaultAccount);
            if (item.Strategy.DefaultAccount != default(Account))
                depthForm.SelectedAccount = item.Strategy.DefaultAccount;

            Price theoAsk = item.TheoAsk;
            depthForm.CenterOnPrice(theoAsk);
            depthForm.Show();
        }

        private void StrategyListForm_TextChanged(object sender, EventArgs e) {
            if(txtRename.Text != Text)
                txtRename.Text = Text;
        }

        /// <summary>
        /// Only the No answer returns; the dialog offers Yes or No, so Yes proceeds. Enabling runs
        /// on the strategy manager and skips strategies already active or being edited.
        /// </summary>
        private void enableAllToolStripMenuItem_Click(object sender, EventArgs e) {
            string message = "Are you sure you would like to enable all the strategies in this window?";
            DialogResult result = MessageBox.Show(this, message, Assembly.GetExecutingAssembly().GetName().Name,
                                                      MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                                                      MessageBoxDefaultButton.Button2);

            if (result == DialogResult.No)
                return;

            Program.StrategyManager.PostOrExecute(() => {
                foreach (StrategyListFormItem strategyItem in strategyListFormItemBindingSource) {
                    StrategyBase strategy = strategyItem.Strategy;
                    if (strategy.Status == StrategyStatus.Unknown
                        && !strategy.Editing) {
                        strategy.Enable();
                    }
                }
            });
        }

        #region reorder drag n drop

        /// <summary>
        /// Refuses by default and accepts only drag data from this grid or from a grid on another
        /// strategy window. Over a cell, a column header or empty grid area, holding Ctrl (bit 8 of
        /// KeyState) copies and anything else moves.
        /// </summary>
        private void DataGridView_DragOver(object sender, DragEventArgs e) {
            e.Effect = DragDropEffects.None;

            IDataObject iData = e.Data;

            //no strategies
            if (!iData.GetDataPresent(typeof(DataGridViewDragData)))
                return;

            var dragData = (DataGridViewDragData) iData.GetData(typeof(DataGridViewDragData));
            DataGridView dgv = dragData.DataGridView;
            {
                //if not the same window, it must come from another strategy window.
                if (!ReferenceEquals(dgv, DataGridView)) {
                    var dragWindow = dgv.FindForm() as StrategyListForm;
                    if (dragWindow == null)
                        return;
                }
            }

            Point p = DataGridView.PointToClient(new Point(e.X, e.Y));
            DataGridView.HitTestInfo hitInfo = DataGridView.HitTest(p.X, p.Y);
            int rowIndex = hitInfo.RowIndex;

            switch (hitInfo.Type) {
                case DataGridViewHitTestType.None:
                case DataGridViewHitTestType.Cell:
                case DataGridViewHitTestType.ColumnHeader:
                    e.Effect = (e.KeyState & 8) == 8
                                   ? DragDropEffects.Copy
                                   : DragDropEffects.Move
                        ;
                    break;
            }
        }

        /// <summary>
        /// Turns the drop point into an insert slot: a column header means the top, a point below
        /// the rows means the end, otherwise the row under the cursor. dumIndex is the first row to
        /// select afterwards; dropping at the end of this grid points it at the last rows. Example:
        /// five rows, two moved to the end, gives slot 5 and dumIndex 3, so rows 3 and 4 are
        /// selected.
        /// </summary>
        private void DataGridView_DragDrop(object sender, DragEventArgs e) {
            IDataObject iData = e.Data;

            if (!iData.GetDataPresent(typeof(DataGridViewDragData)))
                return;

            var dragData = (DataGridViewDragData) iData.GetData(typeof(DataGridViewDragData));

            IList<DataGridViewRow> strategiesToDrop = dragData.Rows;

            Point position = DataGridView.PointToClient(new Point(e.X, e.Y));
            DataGridView dgv = dragData.DataGridView;
            var strategyWindow = this;

            DataGridView.HitTestInfo hitInfo = DataGridView.HitTest(position.X, position.Y);
            int atIndex = hitInfo.RowIndex;
            int dumIndex = atIndex;

            if (hitInfo.Type == DataGridViewHitTestType.ColumnHeader) {
                atIndex = 0;
            }
            else if (atIndex < 0) {
                atIndex = DataGridView.RowCount;
                //move to bottom
                if (ReferenceEquals(strategyWindow, this)) {
                    //adjust for no change.
                    dumIndex = atIndex - strategiesToDrop.Count;
                }
            }

            int count;
            
            switch (e.Effect) {
                case DragDropEffects.Copy:
                    // Rows are handled last to first, each inserted at the same slot, so the
                    // copies end up in their original order. The copy is made through the
                    // strategy's Invoke, and the "*" prefix tells it apart from its source.
                    for (int index = strategiesToDrop.Count - 1; index >= 0; --index) {
                        DataGridViewRow row = strategiesToDrop[index];
                        StrategyBase strategy = ((StrategyListFormItem) row.DataBoundItem).Strategy;

                        StrategyBase cloned = (StrategyBase) strategy.Invoke(new Func<StrategyBase>(strategy.Copy), new object[0]);
                        cloned.Name = "*" + cloned.Name;

                        InsertStrategy(cloned, atIndex);
                    }
                    break;

                case DragDropEffects.Move:
                    bool toOtherWindow = !ReferenceEquals(dgv, DataGridView);

                    for (int index = strategiesToDrop.Count - 1; index >= 0; --index) {
                        var strategyItem = (StrategyListFormItem) strategiesToDrop[index].DataBoundItem;

                        if (toOtherWindow) {
                            // A move from another window takes each strategy out of the source
                            // window without killing it and inserts it here.
                            strategyWindow = dgv.FindForm() as StrategyListForm;
                            var strategy = ((StrategyListFormItem) strategiesToDrop[index].DataBoundItem).Strategy;

                            strategyWindow.RemoveStrategy(strategy, false);
                            InsertStrategy(strategy, atIndex);
                        }
                        else {
                            // Within this grid MoveStrategy adjusts atIndex, keeping the moved
                            // rows together before the drop row, as traced on MoveStrategy.
                            MoveStrategy(strategyItem, ref atIndex);
                        }
                    }
                    break;

                default:
                    return;
            }

            //this was occurring for some reason inside Form.SetSelectedComponentsInternal(), announcing
            //changes to the PropertyGrid. As we are talking to the BindingSource inside, that's bad.
            //So i post it around here somewhere and it appears fixed.. (as well as the cheesy focus window bug)
            strategyWindow.Post(DataGridView.ClearSelection);
            if (!ReferenceEquals(strategyWindow, this)) {
                DataGridView.ClearSelection();
            }

            // Selects the dropped rows, skipping any slot outside the current rows.
            count = strategiesToDrop.Count;
            for(int index = 0, length = count; index < length; ++index) {
                int rowIndex = dumIndex + index;
                if (rowIndex >= 0 && rowIndex < DataGridView.Rows.Count)
                    DataGridView.Rows[rowIndex].Selected = true;
            }
        }
        #endregion

        #region Workspace

        /// <summary>
        /// Serialisable snapshot of one strategy window: the three menu toggles, the strategies in
        /// grid order, the nudge step and the grid layout. Destroy disposes the saved strategies,
        /// and LoaderType tells the workspace which loader rebuilds the window.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
        [DataContract]
        public class WItem : WorkspaceForm.WItem
        {
            [DataMember]
            public bool BoldText;

            [DataMember]
            public bool LargeText;

            [DataMember]
            public bool ShowOrderPanel;

            [DataMember]
            public StrategyBase[] Strategies;

            [DataMember]
            public DataGridViewWorkspaceData DataGridViewWorkspaceData;

            [ DataMember]
            public decimal? VolatilityNudgeIncrement;

            public WItem(StrategyListForm strategyWindow)
                : base(strategyWindow) {
                BoldText = strategyWindow.boldTextToolStripMenuItem.Checked;
                LargeText = strategyWindow.largeTextToolStripMenuItem.Checked;
                ShowOrderPanel = strategyWindow.showOrderPanelToolStripMenuItem.Checked;
                // Read from the sortable list so the saved order is the displayed order, not the
                // insertion order of _strategies.
                Strategies = strategyWindow._underlyingSource.Select(x => x.Strategy).ToArray();
                VolatilityNudgeIncrement = (strategyWindow.VolatilityNudgeIncrement);
                DataGridViewWorkspaceData = new DataGridViewWorkspaceData(strategyWindow.DataGridView);
            }

            public override void Destroy() {
                foreach (StrategyBase strategy in Strategies) {
                    strategy.Dispose();
                }
                base.Destroy();
            }

            protected override Type LoaderType {
                get { return typeof(Loader); }
            }

            /// <summary>
            /// Rebuilds a window from a WItem. Setting the menu checks raises their CheckedChanged
            /// handlers, which apply the fonts, column widths and order panel just as a click
            /// would.
            /// </summary>
            [SuppressUnmanagedCodeSecurity]
            protected class Loader : WorkspaceForm.WItem.Loader
            {
                public Loader(WItem wItem, StrategyListForm strategyWindow)
                    : base(wItem, strategyWindow) {
                    strategyWindow.boldTextToolStripMenuItem.Checked = wItem.BoldText;
                    strategyWindow.largeTextToolStripMenuItem.Checked = wItem.LargeText;
                    strategyWindow.showOrderPanelToolStripMenuItem.Checked = wItem.ShowOrderPanel;

                    // Older workspaces may lack the nudge step; the constructor's 0.25 then stays.
                    if(wItem.VolatilityNudgeIncrement.HasValue)
                        strategyWindow.VolatilityNudgeIncrement = wItem.VolatilityNudgeIncrement.Value;

                    // Strategies are added last to first and each is also registered with the
                    // strategy manager.
                    foreach (StrategyBase strategy in Enumerable.Reverse(wItem.Strategies)) {
                        strategyWindow.AddStrategy(strategy);
                        Program.StrategyManager.AddFromWorkspace(strategy);
                    }

                    if (wItem.DataGridViewWorkspaceData != null)
                        wItem.DataGridViewWorkspaceData.LoadTo(strategyWindow.DataGridView);
                    {
                        // Unfreezing the first frozen column lets the drag column be moved to
                        // display position 0; refreezing the column that was last frozen then
                        // freezes it and every column displayed to its left, so the frozen block
                        // returns with the drag column inside it.
                        var firstColumn = strategyWindow.DataGridView.Columns.GetFirstColumn(DataGridViewElementStates.Frozen);
                        DataGridViewColumn lastFrozenColumn = null;
                        if (firstColumn != null) {
                            lastFrozenColumn = strategyWindow.DataGridView.Columns.GetLastColumn(DataGridViewElementStates.Frozen, DataGridViewElementStates.None);
                            firstColumn.Frozen = false;
                        }

                        strategyWindow.reorderDataGridViewDragColumn.DisplayIndex = 0;

                        if (lastFrozenColumn != null) {
                            lastFrozenColumn.Frozen = true;
                        }

                    }
                }
            }
        }
        #endregion
    }
}
