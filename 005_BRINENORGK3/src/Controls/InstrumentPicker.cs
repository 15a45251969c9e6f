/*
 * Shows the instruments from Program.Instruments in a filterable, read-only grid and keeps the
 * grid in step with that collection through a change subscription taken in OnLoad and dropped in
 * OnHandleDestroyed. Each instrument is wrapped in an InstrumentPickerDataItem and added through
 * the binding source into _instruments, while _instrumentMap gives the wrapper back for removal
 * and consumption. The filter properties and the text box add or remove named criteria on the list
 * and then reapply them. Consumed items sit in a set that the cell formatting handler reads, and
 * every grid selection change raises SelectedInstrumentChanged.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Controls
{
    [SuppressUnmanagedCodeSecurity]
    public class InstrumentPicker : UserControl
    {
        /// <summary>
        /// Wrappers marked as consumed; CellFormatting checks membership here to draw a row in blue
        /// italics, and as a set it ignores a second ConsumeItem for the same item.
        /// </summary>
        private readonly HashSet<InstrumentPickerDataItem> _consumedInstruments = new HashSet<InstrumentPickerDataItem>();
        /// <summary>
        /// One wrapper per instrument, so RemoveInstrument and the ConsumeItem and UnconsumeItem
        /// overloads can find the row object; Dictionary.Add throws if the same instrument is added
        /// twice.
        /// </summary>
        private readonly Dictionary<IInstrument, InstrumentPickerDataItem> _instrumentMap = new Dictionary<IInstrument, InstrumentPickerDataItem>();
        /// <summary>
        /// Criteria are keyed by item property name ("Type", "CallPut", "Underlying", "Instrument",
        /// "Description") and take effect only when ApplyFilter runs.
        /// </summary>
        private readonly SuperBindingList<InstrumentPickerDataItem> _instruments = new SuperBindingList<InstrumentPickerDataItem>();

        private InstrumentType _filterInstrumentType;
        private CallPut _filterCallPut;
        private IInstrument _filterUnderlying;
        private IInstrument _filterExcludeInstrument;
        private InstrumentType _filterExcludeInstrumentType;        

        /// <summary>
        /// Taken from the designer values in the constructor; the grey colour marks the text box as
        /// showing its placeholder, which the Enter and Leave handlers test.
        /// </summary>
        private readonly string _emptyFilterText;
        private readonly Color _emptyFilterColor;

        private IContainer components;
        private TextBox txtFilter;
        private DataGridViewThrottledPaint dgvInstruments;
        private BindingSource instrumentPickerDataItemBindingSource;
        private DataGridViewTextBoxColumn descriptionDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn sourceDataGridViewTextBoxColumn;

        public IInstrument SelectedInstrument
        {
            // Reads only the first selected row, so with several rows selected the others are
            // ignored; null when nothing is selected.
            get { return dgvInstruments.SelectedRows.Count == 0 ? null : ((InstrumentPickerDataItem)dgvInstruments.SelectedRows[0].DataBoundItem).Instrument; }
        }

        public IEnumerable<IInstrument> SelectedInstruments
        {
            // ToList copies the selection so the result does not change with later grid selection.
            get { return dgvInstruments.SelectedRows.Cast<DataGridViewRow>().Select(row => ((InstrumentPickerDataItem)row.DataBoundItem).Instrument).ToList(); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public InstrumentType FilterInstrumentType
        {
            get { return _filterInstrumentType; }
            set
            {
                var oldValue = _filterInstrumentType;

                // Setting the current value returns before touching the filters, so no ApplyFilter
                // runs.
                if (oldValue == value)
                {
                    return;
                }

                _filterInstrumentType = value;

                // Unknown means no filter, so a criterion is removed only if the old value had
                // added one. "Type" is also used by FilterExcludeInstrumentType, so this call
                // names the old criterion, while CallPut and Underlying remove by key alone.
                if (oldValue != InstrumentType.Unknown)
                {
                    _instruments.RemoveFilter("Type", new DiscreetValueFilterCriterion(oldValue, true));
                }

                if (_filterInstrumentType != InstrumentType.Unknown)
                {
                    _instruments.AddFilter("Type", new DiscreetValueFilterCriterion(_filterInstrumentType, true));
                }
                
                _instruments.ApplyFilter();
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public CallPut FilterCallPut
        {
            get { return _filterCallPut; }
            set
            {
                var oldValue = _filterCallPut;

                if (oldValue == value)
                {
                    return;
                }

                _filterCallPut = value;

                if (oldValue != CallPut.Unknown)
                {
                    _instruments.RemoveFilter("CallPut");
                }

                if (_filterCallPut != CallPut.Unknown)
                {
                    _instruments.AddFilter("CallPut", new DiscreetValueFilterCriterion(_filterCallPut));
                }
                _instruments.ApplyFilter();
            }
        }

        public void UpdateFilter()
        {
            // Reapplies the existing criteria without changing them, going through PostOrExecute
            // rather than calling ApplyFilter directly as the setters do.
            this.PostOrExecute(() => _instruments.ApplyFilter());
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IInstrument FilterUnderlying
        {
            get { return _filterUnderlying; }
            set
            {
                var oldValue = _filterUnderlying;

                if (oldValue == value)
                {
                    return;
                }

                _filterUnderlying = value;

                // A null underlying means no filter, matching how Unknown works for the
                // enum-valued properties.
                if (oldValue != null)
                {
                    _instruments.RemoveFilter("Underlying");
                }

                if (_filterUnderlying != null)
                {
                    _instruments.AddFilter("Underlying", new DiscreetValueFilterCriterion(_filterUnderlying));
                }
                _instruments.ApplyFilter();
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IInstrument FilterExcludeInstrument
        {
            get { return _filterExcludeInstrument; }
            set
            {
                var oldValue = _filterExcludeInstrument;

                if (oldValue == value)
                {
                    return;
                }

                _filterExcludeInstrument = value;

                if (oldValue != null)
                {
                    _instruments.RemoveFilter("Instrument");
                }

                if (_filterExcludeInstrument != null)
                {
                    // Built with false, like the criterion in FilterExcludeInstrumentType, as
                    // opposed to the true used for the include type filter.
                    _instruments.AddFilter("Instrument", new DiscreetValueFilterCriterion(_filterExcludeInstrument, false));
                }

                _instruments.ApplyFilter();
            }
        }
        
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public InstrumentType FilterExcludeInstrumentType
        {
            get { return _filterExcludeInstrumentType; }
            set
            {
                var oldValue = _filterExcludeInstrumentType;

                if (oldValue == value)
                {
                    return;
                }

                _filterExcludeInstrumentType = value;

                if (oldValue != InstrumentType.Unknown)
                {
                    _instruments.RemoveFilter("Type", new DiscreetValueFilterCriterion(oldValue, false));
                }

                if (_filterExcludeInstrumentType != InstrumentType.Unknown)
                {
                    _instruments.AddFilter("Type", new DiscreetValueFilterCriterion(_filterExcludeInstrumentType, false));
                }

                _instruments.ApplyFilter();
            }
        }

        [DefaultValue(false)]
        public bool OptionInstrumentsGainsboroed { get; set; }

        public InstrumentPicker()
        {
            InitializeComponent();

            // Must follow InitializeComponent, which sets the "[Filter]" text and grey colour
            // captured here.
            _emptyFilterText = txtFilter.Text;
            _emptyFilterColor = txtFilter.ForeColor;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // In the designer the control neither binds data nor subscribes to
            // Program.Instruments; OnHandleDestroyed checks DesignMode the same way, so it
            // unsubscribes only when a subscription was made.
            if (DesignMode)
                return;

            // Set before populating so that each binding source Add in AddInstrument lands in
            // _instruments.
            instrumentPickerDataItemBindingSource.DataSource = _instruments;

            // Populate list and add event handler

            IInstrument[] instruments;

            // The lambda copies the view into an array returned through the out parameter, and the
            // same call registers Instruments_CollectionChanged for later changes.
            Program.Instruments
                .SubscribeWith(view =>
                {
                    var snapshot = new IInstrument[view.Count];
                    view.CopyTo(snapshot, 0);
                    return snapshot;
                }, out instruments, Instruments_CollectionChanged);

            // Binding is suspended while the initial items are added; ResumeBinding and
            // ResetBindings(false) then refresh the grid once, false meaning the list content
            // changed but not its schema.
            instrumentPickerDataItemBindingSource.SuspendBinding();
            foreach (var instrument in instruments)
            {
                AddInstrument(instrument);
            }
            instrumentPickerDataItemBindingSource.ResumeBinding();
            instrumentPickerDataItemBindingSource.ResetBindings(false);
        }

        protected override void OnHandleDestroyed(EventArgs e)
        {
            if (!DesignMode)
            {
                // Pairs with the subscription in OnLoad and is tied to handle destruction rather
                // than Dispose.
                Program.Instruments.UnsubscribeWith(Instruments_CollectionChanged);
            }
            base.OnHandleDestroyed(e);
        }
        

        // Item list

        private void Instruments_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Handling is deferred through Post with e captured in the closure. Only Add and
            // Remove are acted on; Replace, Move and Reset actions fall through the switch and
            // change nothing.
            this.Post(() =>
            {
                switch (e.Action)
                {
                    case NotifyCollectionChangedAction.Add:
                        foreach (IInstrument instrument in e.NewItems)
                        {
                            AddInstrument(instrument);
                        }
                        break;

                    case NotifyCollectionChangedAction.Remove:
                        foreach (IInstrument instrument in e.OldItems)
                        {
                            RemoveInstrument(instrument);
                        }
                        break;
                }
            });
        }

        private void AddInstrument(IInstrument instrument)
        {

            // The wrapper is handed this control as well as the instrument.
            var item = new InstrumentPickerDataItem(this, instrument);
            instrumentPickerDataItemBindingSource.Add(item);

            _instrumentMap.Add(instrument, item);
        }

        private void RemoveInstrument(IInstrument instrument)
        {

            InstrumentPickerDataItem item;

            // An instrument that was never added is ignored.
            if (!_instrumentMap.TryGetValue(instrument, out item))
                return;

            instrumentPickerDataItemBindingSource.Remove(item);
            // The wrapper is disposed only after the binding source no longer holds it.
            item.Dispose();

            _instrumentMap.Remove(instrument);
        }

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            // Forwards focus to the grid so keyboard input reaches the rows and not the control
            // itself.
            dgvInstruments.Focus();
        }

        public void ConsumeItem()
        {
            // With no selected row, or a row without a bound item, nothing is consumed.
            if (dgvInstruments.SelectedRows.Count <= 0)
            {
                return;
            }

            var item = (InstrumentPickerDataItem)dgvInstruments.SelectedRows[0].DataBoundItem;

            if (item == null)
            {
                return;
            }

            _consumedInstruments.Add(item);
            // Refresh repaints the grid so CellFormatting restyles the row.
            dgvInstruments.Refresh();
        }

        public void ConsumeItem(IInstrument instrument)
        {
            InstrumentPickerDataItem item;
            if (_instrumentMap.TryGetValue(instrument, out item))
            {
                _consumedInstruments.Add(item);
                dgvInstruments.Refresh();
            }
        }

        public void UnconsumeItem(IInstrument instrument)
        {
            InstrumentPickerDataItem item;
            if (_instrumentMap.TryGetValue(instrument, out item))
            {
                _consumedInstruments.Remove(item);
                dgvInstruments.Refresh();
            }
        }

        private void txtFilter_Enter(object sender, EventArgs e)
        {
            // Only the placeholder colour means the placeholder is showing; once the text turns
            // black, entering again keeps the user's text.
            if (txtFilter.ForeColor != _emptyFilterColor)
                return;

            txtFilter.ForeColor = Color.Black;
            // TextChanged is detached while the text is cleared so the placeholder removal does
            // not rebuild the filters.
            txtFilter.TextChanged -= txtFilter_TextChanged;
            txtFilter.Text = "";
            txtFilter.TextChanged += txtFilter_TextChanged;
        }

        private void txtFilter_Leave(object sender, EventArgs e)
        {
            // A non-empty entry stays as typed. When the text is empty, the placeholder comes back
            // without firing TextChanged, so the empty "Description" criterion set while the user
            // deleted the text stays in force.
            if (txtFilter.Text.Length != 0)
                return;

            txtFilter.ForeColor = _emptyFilterColor;
            txtFilter.TextChanged -= txtFilter_TextChanged;
            txtFilter.Text = _emptyFilterText;
            txtFilter.TextChanged += txtFilter_TextChanged;
        }

        private void txtFilter_TextChanged(object sender, EventArgs e)
        {
            // ClearFilters also drops the criteria added by the filter properties, so each one is
            // rebuilt from its backing field before the single ApplyFilter.
            _instruments.ClearFilters();
            // Every text change, including to an empty string, filters the Description property on
            // the typed text.
            _instruments.AddFilter("Description", new StringContainsFilterCriterion(txtFilter.Text));

            if (_filterExcludeInstrument != null)
            {
                _instruments.AddFilter("Instrument", new DiscreetValueFilterCriterion(_filterExcludeInstrument, false));
            }

            if (_filterCallPut != CallPut.Unknown)
            {
                _instruments.AddFilter("CallPut", new DiscreetValueFilterCriterion(_filterCallPut));
            }

            if (_filterInstrumentType != InstrumentType.Unknown)
            {
                _instruments.AddFilter("Type", new DiscreetValueFilterCriterion(_filterInstrumentType));
            }

            if (_filterUnderlying != null)
            {
                _instruments.AddFilter("Underlying", new DiscreetValueFilterCriterion(_filterUnderlying));
            }

            if (_filterExcludeInstrumentType != InstrumentType.Unknown)
            {
                _instruments.AddFilter("Type", new DiscreetValueFilterCriterion(_filterExcludeInstrumentType, false));
            }

            _instruments.ApplyFilter();
        }


        private void dgvInstruments_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            // Each cell looks up its row's bound wrapper; a consumed wrapper gets blue italics and
            // any other gets black regular text.
            var instrumentPickerItem = (InstrumentPickerDataItem)dgvInstruments.Rows[e.RowIndex].DataBoundItem;

            if (_consumedInstruments.Contains(instrumentPickerItem))
            {
                e.CellStyle.ForeColor = Color.Blue;
                // A new Font is built from the cell's current font on every formatting call,
                // changing only the style.
                e.CellStyle.Font = new Font(e.CellStyle.Font, FontStyle.Italic);
            }
            else
            {
                e.CellStyle.ForeColor = Color.Black;
                e.CellStyle.Font = new Font(e.CellStyle.Font, FontStyle.Regular);
            }

            // Applied after the consumed styling, so for a consumed option with
            // OptionInstrumentsGainsboroed set, the colour becomes Gainsboro but the italic font
            // stays.
            if (instrumentPickerItem.Instrument.Type == InstrumentType.Option && OptionInstrumentsGainsboroed)
                e.CellStyle.ForeColor = Color.Gainsboro;
        }

        public event EventHandler SelectedInstrumentChanged;

        private void OnSelectedInstrumentChanged(EventArgs e)
        {
            // Copying to a local keeps the null check and the call on the same delegate, even if a
            // handler unsubscribes in between.
            var handler = SelectedInstrumentChanged;
            if (handler != null) handler(this, e);
        }

        private void dgvInstruments_SelectionChanged(object sender, EventArgs e)
        {
            OnSelectedInstrumentChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Builds the layout: the filter box is docked at the top and the grid fills the rest, with
        /// only the Description and Source columns because AutoGenerateColumns is off. The grid is
        /// added to Controls before the text box, the order WinForms docking needs for the Fill
        /// grid to take only the space left below the top-docked box.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.txtFilter = new TextBox();
            this.dgvInstruments = new DataGridViewThrottledPaint();
            this.descriptionDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.sourceDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.instrumentPickerDataItemBindingSource = new BindingSource(this.components);
            ((ISupportInitialize)(this.dgvInstruments)).BeginInit();
            ((ISupportInitialize)(this.instrumentPickerDataItemBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // txtFilter
            // 
            this.txtFilter.Dock = DockStyle.Top;
            this.txtFilter.ForeColor = Color.Gray;
            this.txtFilter.Location = new Point(0, 0);
            this.txtFilter.Name = "txtFilter";
            this.txtFilter.Size = new Size(391, 20);
            this.txtFilter.TabIndex = 1;
            this.txtFilter.Text = "[Filter]";
            this.txtFilter.TextChanged += new EventHandler(this.txtFilter_TextChanged);
            this.txtFilter.Enter += new EventHandler(this.txtFilter_Enter);
            this.txtFilter.Leave += new EventHandler(this.txtFilter_Leave);
            // 
            // dgvInstruments
            // 
            this.dgvInstruments.AllowUserToAddRows = false;
            this.dgvInstruments.AllowUserToDeleteRows = false;
            this.dgvInstruments.AllowUserToResizeColumns = false;
            this.dgvInstruments.AllowUserToResizeRows = false;
            this.dgvInstruments.AutoGenerateColumns = false;
            this.dgvInstruments.BackgroundColor = Color.Gainsboro;
            this.dgvInstruments.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvInstruments.Columns.AddRange(new DataGridViewColumn[] {
                this.descriptionDataGridViewTextBoxColumn,
                this.sourceDataGridViewTextBoxColumn});
            this.dgvInstruments.DataSource = this.instrumentPickerDataItemBindingSource;
            this.dgvInstruments.Dock = DockStyle.Fill;
            this.dgvInstruments.GridColor = Color.FromArgb(240, 240, 240);
            this.dgvInstruments.Location = new Point(0, 20);
            this.dgvInstruments.Name = "dgvInstruments";
            this.dgvInstruments.ReadOnly = true;
            this.dgvInstruments.RowHeadersVisible = false;
            this.dgvInstruments.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvInstruments.Size = new Size(391, 176);
            this.dgvInstruments.TabIndex = 1;
            this.dgvInstruments.CellFormatting += new DataGridViewCellFormattingEventHandler(this.dgvInstruments_CellFormatting);
            this.dgvInstruments.SelectionChanged += new EventHandler(this.dgvInstruments_SelectionChanged);
            // 
            // descriptionDataGridViewTextBoxColumn
            // 
            this.descriptionDataGridViewTextBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            this.descriptionDataGridViewTextBoxColumn.DataPropertyName = "Description";
            this.descriptionDataGridViewTextBoxColumn.HeaderText = "Description";
            this.descriptionDataGridViewTextBoxColumn.Name = "descriptionDataGridViewTextBoxColumn";
            this.descriptionDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // sourceDataGridViewTextBoxColumn
            // 
            this.sourceDataGridViewTextBoxColumn.DataPropertyName = "Source";
            this.sourceDataGridViewTextBoxColumn.HeaderText = "Source";
            this.sourceDataGridViewTextBoxColumn.Name = "sourceDataGridViewTextBoxColumn";
            this.sourceDataGridViewTextBoxColumn.ReadOnly = true;
            this.sourceDataGridViewTextBoxColumn.Width = 75;
            // 
            // instrumentPickerDataItemBindingSource
            // 
            this.instrumentPickerDataItemBindingSource.DataSource = typeof(InstrumentPickerDataItem);
            // 
            // InstrumentPicker
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.dgvInstruments);
            this.Controls.Add(this.txtFilter);
            this.Name = "InstrumentPicker";
            this.Size = new Size(391, 196);
            ((ISupportInitialize)(this.dgvInstruments)).EndInit();
            ((ISupportInitialize)(this.instrumentPickerDataItemBindingSource)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
