/*
 * Shows the fills of every order in Program.Orders as rows in a sortable, filterable grid, one
 * FillPanelDataItem per fill, kept in a SuperBindingList bound through a BindingSource. Initialize
 * takes a snapshot of the orders and subscribes to later order changes. It also subscribes to each
 * order's fill collection and to its status updates. Change notifications are deferred through
 * Post before they touch the list. Uninitialize, also run from Dispose, undoes every subscription
 * and nulls the list, so handlers that run later return early.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Event;
using BRINENOR.GK3.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.GK3.Controls
{
    internal class FillPanel : UserControl
    {
        /// <summary>
        /// Maps each subscribed order to the disposer returned by SubscribeFills; a key's presence
        /// is what stops an order being subscribed twice, and the map is null before Initialize and
        /// after Uninitialize.
        /// </summary>
        private Dictionary<BRINENOR.CALRAREN.Order, IDisposable> _subscribedOrders;

        public bool Initialized { get; private set; }

        public FillPanel()
        {
            InitializeComponent();
            // Large text is 1.5 times the designer's cell font, so 8.25 gives 12.375.
            this._smallFontSize = this.dgvFills.DefaultCellStyle.Font.Size;
            this._largeFontSize = this._smallFontSize * 1.5f;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.components != null) this.components.Dispose();
                // Releasing the order and fill subscriptions here keeps their sources from calling
                // into a disposed control.
                Uninitialize();
            }
            base.Dispose(disposing);
        }

        #region DataList

        /// <summary>
        /// Null outside the Initialize/Uninitialize window, which is why the public filter methods
        /// and the posted fill handler check it.
        /// </summary>
        private SuperBindingList<FillPanelDataItem> _fills;

        public DataGridView DataGridView
        {
            get { return this.dgvFills; }
        }

        public SuperBindingList<FillPanelDataItem> Underlying
        {
            get { return this._fills; }
        }

        private PropertyDescriptor _sortDescriptor;

        private void InitialFillSort()
        {
            // The sort is applied once, after the initial fills are loaded, ordering rows by Time
            // ascending.
            this._fills.ApplySort(this._sortDescriptor, ListSortDirection.Ascending);
        }

        public void ApplyFilter()
        {
            this._fills.ApplyFilter();
        }

        private void AddFill(FillData fill)
        {
            // Rows are deduplicated by FillKey with a linear scan, so a fill reported both in the
            // initial snapshot and by a later Add event appears once.
            var fpdi = new FillPanelDataItem(fill);
            // If it's already in the list, skip
            if (this._fills.Any(x => x.FillKey == fpdi.FillKey)) return;
            // The grid is moved back to row 0 only if it was already at the top before the add, so
            // a user who scrolled down is left where they are.
            bool scrollToBottom = (dgvFills.VerticalScrollingOffset == 0);
            this._fills.Add(fpdi);
            // Scroll to the first row
            if (scrollToBottom && dgvFills.Rows.Count > 0) dgvFills.FirstDisplayedScrollingRowIndex = 0;
        }

        private void Orders_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Move and Reset actions fall through the switch and are ignored; Replace unsubscribes
            // the old orders before subscribing the new ones.
            this.Post(() =>
                {
                    switch (e.Action)
                    {
                        case NotifyCollectionChangedAction.Add:
                            foreach (BRINENOR.CALRAREN.Order order in e.NewItems) AddSubscribeOrder(order);
                            break;
                        case NotifyCollectionChangedAction.Remove:
                            foreach (BRINENOR.CALRAREN.Order order in e.OldItems) RemoveSubscribeOrder(order);
                            break;
                        case NotifyCollectionChangedAction.Replace:
                            foreach (BRINENOR.CALRAREN.Order order in e.OldItems) RemoveSubscribeOrder(order);
                            foreach (BRINENOR.CALRAREN.Order order in e.NewItems) AddSubscribeOrder(order);
                            break;
                    }
                });
        }

        private void RemoveSubscribeOrder(BRINENOR.CALRAREN.Order order)
        {
            if (!this._subscribedOrders.ContainsKey(order)) return;
            // Rows are collected into a list first because removing from _fills while enumerating
            // it would fail; the subscription is disposed and the handler detached before the rows
            // go.
            var toRemove = this._fills.Where(x => x.Order == order).ToList();
            this._subscribedOrders[order].Dispose();
            order.StatusUpdated -= Order_Updated;
            this._subscribedOrders.Remove(order);
            foreach (var fill in toRemove) this._fills.Remove(fill);
        }

        private void Fills_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // The sender is one order's fill collection; Add events become rows, while Remove only
            // writes to the console and leaves the rows in place.
            this.Post(() =>
                {
                    // A null list means the panel was torn down before this posted work ran.
                    if (this._fills == null) return;
                    switch (e.Action)
                    {
                        case NotifyCollectionChangedAction.Add:
                            foreach (FillData fill in e.NewItems)
                            {
                                AddFill(fill);
                            }
                            break;
                        case NotifyCollectionChangedAction.Remove:
                            Console.WriteLine("removed Fill");
                            break;
                    }
                });
        }

        #endregion

        public void Initialize()
        {
            // Initalize the dictionary
            this._subscribedOrders = new Dictionary<BRINENOR.CALRAREN.Order, IDisposable>();
            // The map and the list must exist before SubscribeWith runs, since adding the
            // snapshot's orders writes fills into both.
            this._fills = new SuperBindingList<FillPanelDataItem>();
            this._fills.NeedsComparer += List_NeedsComparer;
            // An empty item exists only so TypeDescriptor can supply the property descriptor used
            // for sorting.
            var instance = new FillPanelDataItem();
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(instance);
            this._sortDescriptor = properties.Find("Time", false);
            this.fillPanelDataItemBindingSource.DataSource = this._fills;

            BRINENOR.CALRAREN.Order[] filteredOrders;
            // The selector copies the view into an array, so the loop below walks a fixed snapshot
            // while Orders_CollectionChanged receives later changes.
            this._orderSubscription = Program.Orders.SubscribeWith(view =>
                {
                    var temp = new BRINENOR.CALRAREN.Order[view.Count];
                    view.CopyTo(temp, 0);
                    return temp;
                }, out filteredOrders, Orders_CollectionChanged);
            foreach (var order in filteredOrders)
                AddInitialSubscribeOrder(order);
            
            InitialFillSort();
            this.Initialized = true;
        }
        
        public void Uninitialize()
        {
            // Unsubscribe orders
            Program.Orders.UnsubscribeWith(Orders_CollectionChanged);
            // Unsubscribe all orders
            if (_subscribedOrders != null)
            {
                // Each order's fill subscription is disposed and its status handler detached,
                // matching what AddSubscribeOrder and AddInitialSubscribeOrder set up.
                foreach (var pair in _subscribedOrders)
                {
                    pair.Value.Dispose();
                    // Remove event listener for updates
                    pair.Key.StatusUpdated -= Order_Updated;
                }
                this._subscribedOrders.Clear();
                // With the map null, AddSubscribeOrder returns early for any posted order change
                // that runs after teardown.
                this._subscribedOrders = null;
            }

            if (this._fills != null)
            {
                this._fills.NeedsComparer -= List_NeedsComparer;
                this._fills = null;
            }

            if (this.fillPanelDataItemBindingSource != null)
            {
                // Detaching the binding source stops the grid from reading the list that is being
                // dropped.
                this.fillPanelDataItemBindingSource.DataSource = null;
            }

            if (this._orderSubscription != null)
            {
                this._orderSubscription.Dispose();
                this._orderSubscription = null;
            }

            this.Initialized = false;
        }

        private void List_NeedsComparer(object sender, ComparerEventArgs e)
        {
            // Price columns get a PriceComparer in native display mode; other property types are
            // left to the list's own comparison.
            if (e.Property.PropertyType == typeof (Price))
                e.Comparer = new PriceComparer(BRINENOR.GK3.Enumeration.PriceDisplayMode.Native);
        }

        private void AddSubscribeOrder(BRINENOR.CALRAREN.Order order)
        {
            // Returns early on a null order, after Uninitialize, or for an order already in the
            // map.
            if (order == null || this._subscribedOrders == null || this._subscribedOrders.ContainsKey(order)) return;
            // Get all current fills and start subscription
            ICollection<FillData> currentFilles;
            IDisposable disposer = order.SubscribeFills(Fills_CollectionChanged, out currentFilles);
            // Fills that exist now are added at once; later ones arrive through
            // Fills_CollectionChanged.
            foreach (FillData fill in currentFilles) AddFill(fill);
            // Listen to updates so that other closed orders can be filtered
            order.StatusUpdated += Order_Updated;
            // Add to list
            _subscribedOrders.Add(order, disposer);
        }

        private void Order_Updated(object sender, OrderEventArgs e)
        {
            // Only a spread order reaching Complete loses its rows; its subscriptions stay in
            // place until the order leaves the collection or the panel is uninitialized.
            if (e.Order.Status == OrderStatus.Complete && e.Order.Type == OrderType.Spread)
            {
                foreach (var fill in this._fills.Where(x => x.Order == e.Order).ToList())
                    _fills.Remove(fill);
            }
        }

        /// <summary>
        /// Same steps as AddSubscribeOrder without the null guards, which Initialize does not need
        /// because it has just created the map.
        /// </summary>
        private void AddInitialSubscribeOrder(BRINENOR.CALRAREN.Order order)
        {
            // Check if already subscribed (initial)
            if (_subscribedOrders.ContainsKey(order)) return;
            // Get all current fills and start subscription
            ICollection<FillData> currentFilles;
            IDisposable disposer = order.SubscribeFills(Fills_CollectionChanged, out currentFilles);
            foreach (FillData fill in currentFilles) AddFill(fill);
            // Listen to updates so that other closed orders can be filtered
            order.StatusUpdated += Order_Updated;
            // Add to list
            _subscribedOrders.Add(order, disposer);
        }

        #region Form Events

        private void FillPanel_Load(object sender, EventArgs e)
        {
        }

        #endregion

        #region DGV Events

        private void dgvFills_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            var fill = dgvFills.Rows[e.RowIndex].DataBoundItem as FillPanelDataItem;
            if (fill == null) return;
            // Buy fills are blue and every other side is red; copying the colour to
            // SelectionForeColor keeps it on selected rows.
            e.CellStyle.ForeColor = (fill.Side == Side.Buy) ? Color.Blue : Color.Red;
            e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor;
        }

        private FilterContextMenu<FillPanelDataItem> _filterContextMenu;

        private void dgvFills_CellContextMenuStripNeeded(object sender, DataGridViewCellContextMenuStripNeededEventArgs e)
        {
            // Only column header cells (row -1 with a real column) get a filter menu, built from
            // the criteria already set for that column's DataPropertyName; each new menu replaces
            // the one held in the field.
            if (e.RowIndex != -1 || e.ColumnIndex == -1) return;
            int columnIndex = e.ColumnIndex;
            var column = dgvFills.Columns[columnIndex];
            this._filterContextMenu = new FilterContextMenu<FillPanelDataItem>(this._fills, column, this.dgvFills,
                                                                          this._fills.GetFilterCriteria(
                                                                              column.DataPropertyName));
            e.ContextMenuStrip = this._filterContextMenu.ContextMenuStrip;
        }

        private void dgvFills_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // Header double-clicks are ignored; a row opens a depth window for the fill's
            // instrument and account, centred on the fill price.
            if (e.RowIndex == -1) return;
            var fill = (FillPanelDataItem) dgvFills.Rows[e.RowIndex].DataBoundItem;

            var f = new InstrumentDepthForm(fill.Order.Instrument, fill.Account);
            f.SelectedAccount = fill.Account;
            f.CenterOnPrice(fill.Price);
            f.Show();
        }

        #endregion

        #region FilterMethods

        public void AddFilter(string propertyName, IFilterCriterion criteria)
        {
            if (this._fills == null) return;
            // The filter takes effect at once; before Initialize or after Uninitialize the call
            // does nothing.
            this._fills.AddFilter(propertyName, criteria);
            this._fills.ApplyFilter();
        }

        public void ClearFilters()
        {
            if (this._fills == null) return;
            // Removes every filter and reapplies, so all rows show again.
            this._fills.ClearFilters();
            this._fills.ApplyFilter();
        }

        #endregion

        #region Fonts

        private readonly float _smallFontSize;
        private readonly float _largeFontSize;
        private bool _bold;

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Bold {
            get { return this._bold; }
            set
                {
                this._bold = value;
                // Keeps the current font's family and size and only swaps the style, applying it
                // to both cells and column headers.
                var f = new Font(this.dgvFills.DefaultCellStyle.Font, (this._bold) ? FontStyle.Bold : FontStyle.Regular);
                this.dgvFills.DefaultCellStyle.Font = f;
                this.dgvFills.ColumnHeadersDefaultCellStyle.Font = f;
                this.dgvFills.Invalidate(); // Mono's grid does not repaint for a new font by itself
            }
        }

        private bool _large;

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Large
        {
            get { return _large; }
            set 
            { 
                _large = value;
                float fontSize = this._large ? this._largeFontSize : this._smallFontSize;
                // 1 * 2 is integer 2, then / 3f gives about 0.667. Widths grow by 1.5 and shrink
                // by that factor, and the int cast truncates. For example, 160 becomes 240 and
                // back to 160, but 85 becomes 127 and then 84.
                float mult = this._large ? 1.5f : 1 * 2 / 3f;
                this.dgvFills.BeginUpdate();
                foreach (DataGridViewColumn c in this.dgvFills.Columns) c.Width = (int) (c.Width*mult);
                var f = this.dgvFills.DefaultCellStyle.Font;
                f = new Font(f.FontFamily, fontSize, f.Style);
                this.dgvFills.DefaultCellStyle.Font = f;
                this.dgvFills.ColumnHeadersDefaultCellStyle.Font = f;
                // Rows take the text's height, as Mono draws no text that does not fit its row.
                this.dgvFills.RowTemplate.Height = f.Height + 9;
                // RowTemplate only affects rows created later, so rows already present are resized
                // by hand.
                foreach (DataGridViewRow row in this.dgvFills.Rows) row.Height = this.dgvFills.RowTemplate.Height;
                this.dgvFills.EndUpdate(true);
            }
        }

        #endregion

        /// <summary>
        /// Disposer from Program.Orders.SubscribeWith; disposed and nulled in Uninitialize.
        /// </summary>
        private IDisposable _orderSubscription;

        #region Component Designer generated code

        private IContainer components;
        private DataGridViewThrottledPaint dgvFills;
        private BindingSource fillPanelDataItemBindingSource;
        private DataGridViewTextBoxColumn timeDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn instrumentDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn InstrumentType;
        private DataGridViewTextBoxColumn fillQtyDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn Price;
        private DataGridViewTextBoxColumn strategyDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn sourceDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn Account;
        private DataGridViewTextBoxColumn instrumentSourceDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn sideDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn orderIDDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn fillKeyDataGridViewTextBoxColumn;

        private void InitializeComponent()
        {
            this.components = new Container();
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            this.dgvFills = new DataGridViewThrottledPaint();
            this.timeDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.instrumentDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.InstrumentType = new DataGridViewTextBoxColumn();
            this.fillQtyDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.Price = new DataGridViewTextBoxColumn();
            this.strategyDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.sourceDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.Account = new DataGridViewTextBoxColumn();
            this.instrumentSourceDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.sideDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.orderIDDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.fillKeyDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.fillPanelDataItemBindingSource = new BindingSource(this.components);
            ((ISupportInitialize)(this.dgvFills)).BeginInit();
            ((ISupportInitialize)(this.fillPanelDataItemBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // dgvFills
            // 
            this.dgvFills.AllowUserToAddRows = false;
            this.dgvFills.AllowUserToOrderColumns = true;
            this.dgvFills.AllowUserToResizeRows = false;
            this.dgvFills.AutoGenerateColumns = false;
            this.dgvFills.BackgroundColor = Color.Gainsboro;
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = SystemColors.Control;
            dataGridViewCellStyle1.Font = new Font("Segoe UI", 8.25F);
            dataGridViewCellStyle1.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.False;
            this.dgvFills.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvFills.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvFills.Columns.AddRange(new DataGridViewColumn[] {
                this.timeDataGridViewTextBoxColumn,
                this.instrumentDataGridViewTextBoxColumn,
                this.InstrumentType,
                this.fillQtyDataGridViewTextBoxColumn,
                this.Price,
                this.strategyDataGridViewTextBoxColumn,
                this.sourceDataGridViewTextBoxColumn,
                this.Account,
                this.instrumentSourceDataGridViewTextBoxColumn,
                this.sideDataGridViewTextBoxColumn,
                this.orderIDDataGridViewTextBoxColumn,
                this.fillKeyDataGridViewTextBoxColumn});
            this.dgvFills.DataSource = this.fillPanelDataItemBindingSource;
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = SystemColors.Window;
            dataGridViewCellStyle2.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = Color.Khaki;
            dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.False;
            this.dgvFills.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgvFills.Dock = DockStyle.Fill;
            this.dgvFills.GridColor = Color.FromArgb(240, 240, 240);
            this.dgvFills.Location = new Point(0, 0);
            this.dgvFills.Name = "dgvFills";
            this.dgvFills.RowHeadersVisible = false;
            this.dgvFills.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvFills.Size = new Size(995, 189);
            this.dgvFills.TabIndex = 0;
            this.dgvFills.CellContextMenuStripNeeded += new DataGridViewCellContextMenuStripNeededEventHandler(this.dgvFills_CellContextMenuStripNeeded);
            this.dgvFills.CellDoubleClick += new DataGridViewCellEventHandler(this.dgvFills_CellDoubleClick);
            this.dgvFills.CellFormatting += new DataGridViewCellFormattingEventHandler(this.dgvFills_CellFormatting);
            // 
            // timeDataGridViewTextBoxColumn
            // 
            this.timeDataGridViewTextBoxColumn.DataPropertyName = "Time";
            dataGridViewCellStyle3.Format = "yyyy/MM/dd HH:mm:ss.fff";
            this.timeDataGridViewTextBoxColumn.DefaultCellStyle = dataGridViewCellStyle3;
            this.timeDataGridViewTextBoxColumn.HeaderText = "Time";
            this.timeDataGridViewTextBoxColumn.Name = "timeDataGridViewTextBoxColumn";
            this.timeDataGridViewTextBoxColumn.ReadOnly = true;
            this.timeDataGridViewTextBoxColumn.Width = 160;
            // 
            // instrumentDataGridViewTextBoxColumn
            // 
            this.instrumentDataGridViewTextBoxColumn.DataPropertyName = "Instrument";
            this.instrumentDataGridViewTextBoxColumn.HeaderText = "Instrument";
            this.instrumentDataGridViewTextBoxColumn.Name = "instrumentDataGridViewTextBoxColumn";
            this.instrumentDataGridViewTextBoxColumn.ReadOnly = true;
            this.instrumentDataGridViewTextBoxColumn.Width = 180;
            // 
            // InstrumentType
            // 
            this.InstrumentType.DataPropertyName = "InstrumentType";
            this.InstrumentType.HeaderText = "Inst Type";
            this.InstrumentType.Name = "InstrumentType";
            this.InstrumentType.ReadOnly = true;
            this.InstrumentType.Visible = false;
            this.InstrumentType.Width = 85;
            // 
            // fillQtyDataGridViewTextBoxColumn
            // 
            this.fillQtyDataGridViewTextBoxColumn.DataPropertyName = "FillQty";
            this.fillQtyDataGridViewTextBoxColumn.HeaderText = "FillQty";
            this.fillQtyDataGridViewTextBoxColumn.Name = "fillQtyDataGridViewTextBoxColumn";
            this.fillQtyDataGridViewTextBoxColumn.ReadOnly = true;
            this.fillQtyDataGridViewTextBoxColumn.Width = 70;
            // 
            // Price
            // 
            this.Price.DataPropertyName = "Price";
            this.Price.HeaderText = "Price";
            this.Price.Name = "Price";
            this.Price.ReadOnly = true;
            // 
            // strategyDataGridViewTextBoxColumn
            // 
            this.strategyDataGridViewTextBoxColumn.DataPropertyName = "Strategy";
            this.strategyDataGridViewTextBoxColumn.HeaderText = "Strategy";
            this.strategyDataGridViewTextBoxColumn.Name = "strategyDataGridViewTextBoxColumn";
            this.strategyDataGridViewTextBoxColumn.ReadOnly = true;
            this.strategyDataGridViewTextBoxColumn.Width = 85;
            // 
            // sourceDataGridViewTextBoxColumn
            // 
            this.sourceDataGridViewTextBoxColumn.DataPropertyName = "Source";
            this.sourceDataGridViewTextBoxColumn.HeaderText = "Source";
            this.sourceDataGridViewTextBoxColumn.Name = "sourceDataGridViewTextBoxColumn";
            this.sourceDataGridViewTextBoxColumn.ReadOnly = true;
            this.sourceDataGridViewTextBoxColumn.Width = 85;
            // 
            // Account
            // 
            this.Account.DataPropertyName = "Account";
            this.Account.HeaderText = "Account";
            this.Account.Name = "Account";
            this.Account.ReadOnly = true;
            // 
            // instrumentSourceDataGridViewTextBoxColumn
            // 
            this.instrumentSourceDataGridViewTextBoxColumn.DataPropertyName = "InstrumentSource";
            this.instrumentSourceDataGridViewTextBoxColumn.HeaderText = "Adapter";
            this.instrumentSourceDataGridViewTextBoxColumn.Name = "instrumentSourceDataGridViewTextBoxColumn";
            this.instrumentSourceDataGridViewTextBoxColumn.ReadOnly = true;
            this.instrumentSourceDataGridViewTextBoxColumn.Width = 85;
            // 
            // sideDataGridViewTextBoxColumn
            // 
            this.sideDataGridViewTextBoxColumn.DataPropertyName = "Side";
            this.sideDataGridViewTextBoxColumn.HeaderText = "Side";
            this.sideDataGridViewTextBoxColumn.Name = "sideDataGridViewTextBoxColumn";
            this.sideDataGridViewTextBoxColumn.ReadOnly = true;
            this.sideDataGridViewTextBoxColumn.Width = 70;
            // 
            // orderIDDataGridViewTextBoxColumn
            // 
            this.orderIDDataGridViewTextBoxColumn.DataPropertyName = "OrderID";
            this.orderIDDataGridViewTextBoxColumn.HeaderText = "OrderID";
            this.orderIDDataGridViewTextBoxColumn.Name = "orderIDDataGridViewTextBoxColumn";
            this.orderIDDataGridViewTextBoxColumn.ReadOnly = true;
            this.orderIDDataGridViewTextBoxColumn.Visible = false;
            this.orderIDDataGridViewTextBoxColumn.Width = 250;
            // 
            // fillKeyDataGridViewTextBoxColumn
            // 
            this.fillKeyDataGridViewTextBoxColumn.DataPropertyName = "FillKey";
            this.fillKeyDataGridViewTextBoxColumn.HeaderText = "FillKey";
            this.fillKeyDataGridViewTextBoxColumn.Name = "fillKeyDataGridViewTextBoxColumn";
            this.fillKeyDataGridViewTextBoxColumn.ReadOnly = true;
            this.fillKeyDataGridViewTextBoxColumn.Visible = false;
            this.fillKeyDataGridViewTextBoxColumn.Width = 250;
            // 
            // fillPanelDataItemBindingSource
            // 
            this.fillPanelDataItemBindingSource.DataSource = typeof(FillPanelDataItem);
            // 
            // FillPanel
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.dgvFills);
            this.Name = "FillPanel";
            this.Size = new Size(995, 189);
            this.Load += new EventHandler(this.FillPanel_Load);
            ((ISupportInitialize)(this.dgvFills)).EndInit();
            ((ISupportInitialize)(this.fillPanelDataItemBindingSource)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion
    }

    /// <summary>
    /// A snapshot of one fill taken at construction: every property has a private setter and is
    /// only assigned in the constructor, so a row does not follow later changes to the order or
    /// instrument.
    /// </summary>
    public class FillPanelDataItem
    {
        public BRINENOR.CALRAREN.Order Order { get; private set; }
        public OrderID OrderID { get; private set; }
        public string FillKey { get; private set; }
        public string Instrument { get; private set; }
        public InstrumentType InstrumentType { get; private set; }
        public Price Price { get; private set; }
        public uint FillQty { get; private set; }
        public Side Side { get; private set; }
        public DateTime Time { get; private set; }
        public string Strategy { get; private set; }
        public string InstrumentSource { get; private set; }
        public OrderSource Source { get; private set; }
        public Account Account { get; private set; }
        public IInstrument Underlying { get; private set; }
        
        /// <summary>
        /// Used by Initialize only to read property descriptors; all its properties stay at their
        /// defaults.
        /// </summary>
        public FillPanelDataItem() { }

        public FillPanelDataItem(FillData fill)
        {
            this.Order = fill.Order;
            this.OrderID = fill.Order.OrderID;
            this.FillKey = fill.Key;
            this.Instrument = fill.Order.Instrument.ShortDescription;
            this.InstrumentType = fill.Order.Instrument.Type;
            this.Price = fill.Price;
            this.FillQty = fill.Quantity;
            this.Side = fill.Side;
            this.Time = fill.Time;
            this.Account = fill.Order.Account;
            // Strategy stays null when the order has no source name.
            if (fill.Order.SourceName != null) this.Strategy = fill.Order.SourceName;
            this.InstrumentSource = fill.Order.Instrument.Source;
            this.Source = fill.Order.Source;
            var greeks = fill.Order.Instrument as IInstrumentGreek;
            // For an instrument implementing IInstrumentGreek with a non-null Underlying, that
            // underlying is stored; otherwise the instrument itself is.
            if (greeks == null || greeks.Underlying == null) this.Underlying = fill.Order.Instrument;
            else this.Underlying = greeks.Underlying;
        }

        /// <summary>
        /// These strings equal the names of the Underlying and Time properties.
        /// </summary>
        public const string UnderlyingPropertyName = "Underlying";
        public const string TimePropertyName = "Time";
    }
}
