/*
 * Shows orders in a grid backed by a binding list of per-order row items, and keeps that list in
 * step with Program.Orders by subscribing on load and unsubscribing on close. OrderItemMap ties
 * each Order to its row item, so adds, removals and replacements from the shared collection can
 * find the right row. Menu items control text size and weight, which panels are shown (orders,
 * order modifiers, fills, P&L) and a today-only filter. The fill and P&L panels are initialized
 * when shown and uninitialized when hidden or when the form closes. WItem saves the menu states,
 * grid layouts and filter lists for the workspace, and its Loader writes them back.
 * FilteredOrderList gives the order modifier control a read-only IList<Order> view of the same
 * binding list.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;
using System.Windows.Forms;
using log4net;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Event;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

using SortOrder=System.Windows.Forms.SortOrder;
using System.Diagnostics.CodeAnalysis;

#endregion

namespace BRINENOR.GK3.Forms
{
    [SuppressUnmanagedCodeSecurity]
internal partial class OrderListForm : WorkspaceForm
    {
        #region Shadow

        /// <summary>
        /// Snapshots this form's current state into a WItem for saving with the workspace.
        /// </summary>
        public override WorkspaceForm.WItem ToWorkspace()
        {
            return new WItem(this);
        }

        [SuppressUnmanagedCodeSecurity]
        [DataContract]
        public new class WItem : WorkspaceForm.WItem
        {
            [DataMember]
            public bool BoldText;

            [DataMember]
            public bool LargeText;

            [DataMember]
            public bool ShowOrderModifiers;

            [DataMember]
            public bool ShowPL;

            [DataMember]
            public bool ShowFill;

            [DataMember]
            public bool ShowOrders;

            [DataMember]
            public bool BidAskSettle;

            [DataMember]
            public bool FIFO;

            [DataMember]
            public DataGridViewWorkspaceData dgvOrdersWorkspaceData;
            
            [DataMember]
            public DataGridViewWorkspaceData dgvFillsWorkspaceData;

            [DataMember]
            public DataGridViewWorkspaceData dgvPNLWorkspaceData;

            [DataMember]
            private List<PropertyFilterList> OrderFilterLists;

            [DataMember]
            private List<PropertyFilterList> FillFilterLists;

            [DataMember]
            private List<PropertyFilterList> PNLFilterLists;


            /// <summary>
            /// Reads every menu check state straight from the form. The fill and P&amp;L grid
            /// layouts and filter lists are saved only when that panel has an Underlying list, so a
            /// panel that was never shown leaves its fields null.
            /// </summary>
            public WItem(OrderListForm orderBook) : base(orderBook)
            {
                BoldText = orderBook.boldTextToolStripMenuItem.Checked;
                LargeText = orderBook.largeTextToolStripMenuItem.Checked;

                ShowOrderModifiers = orderBook.showOrderModifiersToolStripMenuItem.Checked;
                ShowPL = orderBook.showPNLPanelToolStripMenuItem.Checked;
                ShowOrders = orderBook.showOrdersToolStripMenuItem.Checked;
                ShowFill = orderBook.showFillBookToolStripMenuItem.Checked;

                BidAskSettle = orderBook.bidAskSettleToolStripMenuItem.Checked;
                FIFO = orderBook.fIFOLIFOToolStripMenuItem.Checked;

                dgvOrdersWorkspaceData = new DataGridViewWorkspaceData(orderBook.dataGridView);
                if (orderBook.fillPanel.Underlying != null)
                {
                    dgvFillsWorkspaceData = new DataGridViewWorkspaceData(orderBook.fillPanel.DataGridView);
                }
                if (orderBook.pnlPNL.Underlying != null)
                {
                    dgvPNLWorkspaceData = new DataGridViewWorkspaceData(orderBook.pnlPNL.DataGridView);
                }
                
                OrderFilterLists = orderBook._underlyingSource.GetFilterList();
                if (orderBook.fillPanel.Underlying != null)
                {
                    FillFilterLists = orderBook.fillPanel.Underlying.GetFilterList();
                }
                if (orderBook.pnlPNL.Underlying != null)
                {
                    PNLFilterLists = orderBook.pnlPNL.Underlying.GetFilterList();
                }
            }

            /// <summary>
            /// Tells the base WItem which type rebuilds the form from this snapshot.
            /// </summary>
            protected override Type LoaderType { get { return typeof(Loader); } }

            [SuppressUnmanagedCodeSecurity]
            protected new class Loader : WorkspaceForm.WItem.Loader
            {
                public WorkspaceForm WorkspaceForm { get; private set; }

                /// <summary>
                /// Applies the saved state in order: menu checks first, then grid layouts, then
                /// filter lists. Changing a menu check can run its CheckedChanged handler, such as
                /// the font scaling or panel layout handlers, before the grids are restored.
                /// </summary>
                public Loader(WItem wItem, OrderListForm orderBook) : base(wItem, orderBook)
                {
                    orderBook.boldTextToolStripMenuItem.Checked = wItem.BoldText;
                    orderBook.largeTextToolStripMenuItem.Checked = wItem.LargeText;

                    orderBook.showOrdersToolStripMenuItem.Checked = true;
                    orderBook.showOrderModifiersToolStripMenuItem.Checked = wItem.ShowOrderModifiers;
                    orderBook.showPNLPanelToolStripMenuItem.Checked = wItem.ShowPL;
                    orderBook.showFillBookToolStripMenuItem.Checked = wItem.ShowFill;
                    orderBook.showOrdersToolStripMenuItem.Checked = wItem.ShowOrders;

                    orderBook.bidAskSettleToolStripMenuItem.Checked = wItem.BidAskSettle;
                    orderBook.fIFOLIFOToolStripMenuItem.Checked = wItem.FIFO;

                    // A null layout comes from a snapshot that skipped that panel, so that grid
                    // keeps its current layout.
                    if (wItem.dgvOrdersWorkspaceData != null)
                    {
                        wItem.dgvOrdersWorkspaceData.LoadTo(orderBook.dataGridView);
                    }
                    if (wItem.dgvFillsWorkspaceData != null)
                    {
                        wItem.dgvFillsWorkspaceData.LoadTo(orderBook.fillPanel.DataGridView);
                    }
                    if (wItem.dgvPNLWorkspaceData != null)
                    {
                        wItem.dgvPNLWorkspaceData.LoadTo(orderBook.pnlPNL.DataGridView);
                    }

                    // After the saved filters are restored, each filtered column's header gets a
                    // marker appended, so "Price" becomes "Price ∴".
                    if (wItem.OrderFilterLists != null)
                    {
                        orderBook._underlyingSource.SetFilterList(wItem.OrderFilterLists);

                        foreach (DataGridViewColumn column in orderBook.dataGridView.Columns)
                        {
                            if (orderBook._underlyingSource.PropertyIsFiltered(column.DataPropertyName))
                            {
                                column.HeaderText += " " + '∴';
                            }
                        }
                    }

                    // Same marker pass as for the orders grid, applied to the fill panel's grid
                    // and its own filter list.
                    if (wItem.FillFilterLists != null)
                    {
                        orderBook.fillPanel.Underlying.SetFilterList(wItem.FillFilterLists);

                        foreach (DataGridViewColumn column in orderBook.fillPanel.DataGridView.Columns)
                        {
                            if (orderBook.fillPanel.Underlying.PropertyIsFiltered(column.DataPropertyName))
                            {
                                column.HeaderText += " " + '∴';
                            }
                        }
                    }

                    // Same marker pass applied to the P&L panel's grid and its filter list.
                    if (wItem.PNLFilterLists != null)
                    {
                        orderBook.pnlPNL.Underlying.SetFilterList(wItem.PNLFilterLists);

                        foreach (DataGridViewColumn column in orderBook.pnlPNL.DataGridView.Columns)
                        {
                            if (orderBook.pnlPNL.Underlying.PropertyIsFiltered(column.DataPropertyName))
                            {
                                column.HeaderText += " " + '∴';
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A read-only IList&lt;Order&gt; view over the form's binding list of row items. Each
        /// index maps to that row item's Order, and nothing is copied, so the view always shows the
        /// list's current contents.
        /// </summary>
        public class FilteredOrderList : IList<Order>
        {
            private readonly SuperBindingList<OrderListFormItem> _underlyingSource;
            public FilteredOrderList(SuperBindingList<OrderListFormItem> underlyingSource)
            {
                _underlyingSource = underlyingSource;
                // Subscribes to the binding list's ListChanged event so consumers of this view are
                // told about any change to it.
                _underlyingSource.ListChanged += _underlyingSource_ListChanged;
            }

            /// <summary>
            /// Every kind of list change, including resets and item property changes, becomes one
            /// CollectionChanged event with empty args.
            /// </summary>
            private void _underlyingSource_ListChanged(object sender, ListChangedEventArgs e)
            {
                OnCollectionChanged(EventArgs.Empty);
            }


            public event EventHandler CollectionChanged;

            private void OnCollectionChanged(EventArgs e)
            {
                var handler = CollectionChanged;
                if (handler != null) { handler(this, e); }
            }

            /// <summary>
            /// Linear scan that compares with ==. It returns the first matching position or -1, so
            /// Contains costs one pass over the list.
            /// </summary>
            public int IndexOf(Order item)
            {
                for (int i = 0; i < Count; ++i)
                {
                    Order x = this[i];
                    if (x == item) { return i; }
                }
                return -1;
            }

            /// <summary>
            /// Every mutating member throws NotSupportedException. Rows are added and removed only
            /// by the form, through the binding list.
            /// </summary>
            void IList<Order>.Insert(int index, Order item)
            {
                throw new NotSupportedException();
            }

            void IList<Order>.RemoveAt(int index)
            {
                throw new NotSupportedException();
            }

            /// <summary>
            /// Indexes the binding list directly and returns that row item's Order.
            /// </summary>
            public Order this[int index]
            {
                get { return _underlyingSource[index].Order; }
            }

            Order IList<Order>.this[int index]
            {
                get
                {
                    return this[index];
                }
                set
                {
                    throw new NotSupportedException();
                }
            }

            void ICollection<Order>.Add(Order item)
            {
                throw new NotSupportedException();
            }

            void ICollection<Order>.Clear()
            {
                throw new NotSupportedException();
            }

            public bool Contains(Order item)
            {
                return IndexOf(item) != -1;
            }

            /// <summary>
            /// Writes Count orders starting at arrayIndex. With 3 items and arrayIndex 2, array
            /// slots 2, 3 and 4 are written.
            /// </summary>
            public void CopyTo(Order[] array, int arrayIndex)
            {
                for (int i = 0; i < Count; ++i)
                {
                    array[arrayIndex++] = this[i];
                }
            }

            public int Count
            {
                get { return _underlyingSource.Count; }
            }

            bool ICollection<Order>.IsReadOnly
            {
                get { return true; }
            }

            bool ICollection<Order>.Remove(Order item)
            {
                throw new NotSupportedException();
            }

            /// <summary>
            /// Projects each row item to its Order lazily through LINQ, so the enumeration reads
            /// the binding list as it goes.
            /// </summary>
            public IEnumerator<Order> GetEnumerator()
            {
                return _underlyingSource.Select(x => x.Order).GetEnumerator();
            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }
        }
        
        #endregion

        #region Members

        /// <summary>
        /// Font sizes for the two text modes. The small size is the grid's designer font size, and
        /// the large size is 1.5 times it, so 8 becomes 12.
        /// </summary>
        private readonly float _smallFontSize;
        private readonly float _largeFontSize;

        #endregion

        #region Public Events

        /// <summary>
        /// Raised when the binding list reports that its filtered items changed, for example after
        /// a filter is applied.
        /// </summary>
        public event EventHandler FilteredOrdersChanged;

        private void OnFilteredOrdersChanged(EventArgs e)
        {
            var handler = FilteredOrdersChanged;
            if (handler != null) { handler(this, e); }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// One row item per Order. Add, remove and replace handling looks rows up here instead of
        /// searching the grid.
        /// </summary>
        public readonly Dictionary<Order, OrderListFormItem> OrderItemMap = new Dictionary<Order, OrderListFormItem>();
        #endregion

        #region Private Members

        /// <summary>
        /// The single list behind the orders grid. The order modifier view and the P&amp;L panel
        /// are both given this same list.
        /// </summary>
        private readonly SuperBindingList<OrderListFormItem> _underlyingSource = new SuperBindingList<OrderListFormItem>();
        
        /// <summary>
        /// Rebuilt each time a header context menu is requested, and holds the most recent one.
        /// </summary>
        private FilterContextMenu<OrderListFormItem> _filterContextMenu;

        private bool _showOnlyToday;

        /// <summary>
        /// Set once the panel layout handler has run, so Load no longer collapses the lower panel
        /// that layout chose to show.
        /// </summary>
        private bool _dontSmashPanelOnLoad = false;

        #endregion

        #region Constructor

        public OrderListForm()
        {
            InitializeComponent();
            // The modifier control gets a live view of the same binding list, not a copy.
            orderModifierControl.FilteredOrderList = new FilteredOrderList(_underlyingSource);
            _smallFontSize = dataGridView.DefaultCellStyle.Font.Size;
            _largeFontSize = _smallFontSize * 1.5f;
            // Starts the rename box with the form title. The two TextChanged handlers then keep
            // the box and the title equal.
            txtRename.Text = Text;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Does nothing in the designer. The lower panel starts collapsed unless the panel layout
        /// handler has already run.
        /// </summary>
        private void OrderBook_Load(object sender, EventArgs e)
        {
            if (DesignMode) { return; }

            if (!_dontSmashPanelOnLoad)
            {
                mainSplitContainer.Panel2Collapsed = true;
            }
            mainSplitContainer.Panel2.VisibleChanged += splitContainerPanel2_VisibleChanged;
            // Calls the padding handler once by hand, so the padding matches the panel's starting
            // state before any visibility change happens.
            splitContainerPanel2_VisibleChanged(mainSplitContainer.Panel2, EventArgs.Empty);

            orderListFormItemBindingSource.DataSource = _underlyingSource;

            Order[] orders;
            // Gets an array snapshot of the current orders and registers Orders_CollectionChanged
            // for later changes. Each order in the snapshot is then added as a row.
            Program.Orders.SubscribeWith(view => view.ToArray(), out orders, Orders_CollectionChanged);
            foreach (var order in orders)
            {
                AddOrder(order);
            }
            // Price columns get a custom comparer when sorting, and the form forwards
            // filtered-item changes from the list.
            _underlyingSource.NeedsComparer += List_NeedsComparer;
            _underlyingSource.FilteredItemsChanged += _underlyingSource_FilteredItemsChanged;
        }

        private void _underlyingSource_FilteredItemsChanged(object sender, FilteredItemsChangedEventArgs e)
        {
            OnFilteredOrdersChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Unsubscribes before disposing rows, so no further order changes are handled while the
        /// rows are being torn down. The loop disposes each item from a copied list, not from the
        /// live binding list.
        /// </summary>
        private void OrderListForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            Program.Orders.UnsubscribeWith(Orders_CollectionChanged);
            foreach (var item in _underlyingSource.ToList())
            {
                var x = item;
                if (x != null) x.Dispose();
            }

            fillPanel.Uninitialize();
            pnlPNL.Uninitialize();
        }

        /// <summary>
        /// Only Price-typed properties get a comparer, which compares in native display mode. Any
        /// other property type leaves e.Comparer as it is.
        /// </summary>
        private void List_NeedsComparer(object sender, ComparerEventArgs e)
        {
            if (e.Property.PropertyType == typeof(Price))
            {
                e.Comparer = new PriceComparer(PriceDisplayMode.Native);
            }
        }
    
        /// <summary>
        /// The whole change is handled inside a delegate passed to ControlHelper.Post with this
        /// form, not directly in the collection's callback.
        /// </summary>
        private void Orders_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            ControlHelper.Post(this, () =>
            {
                switch (e.Action)
                {
                    case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
                        {
                            foreach (Order change in e.NewItems)
                            {
                                AddOrder(change);
                            }
                        }
                        break;
                    case System.Collections.Specialized.NotifyCollectionChangedAction.Move:
                        // ignore
                        break;
                    // Removal finds each order through OrderItemMap, so an order that never had a
                    // row is ignored.
                    case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
                        {
                            foreach (Order change in e.OldItems)
                            {
                                RemoveOrder(change);
                            }
                        }
                        break;
                    // Replaced items are paired by position, old[i] with new[i], so unequal counts
                    // throw instead of pairing them wrongly.
                    case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
                        {
                            if (e.NewItems.Count != e.OldItems.Count) { throw new Exception("NewItem and OldItem counts are different"); }

                            for (int i = 0; i < e.NewItems.Count; i++)
                            {
                                InvalidateOrder((Order)e.OldItems[i], (Order)e.NewItems[i]);
                            }
                        }
                        break;
                    // Move and Reset change no rows here.
                    case System.Collections.Specialized.NotifyCollectionChangedAction.Reset:
                        {
                        }
                        break;
                }
            });
        }

        /// <summary>
        /// Keeps the existing grid item and swaps the order it shows. The map entry is moved to
        /// the new order.
        /// </summary>
        private void InvalidateOrder(Order oldOrder, Order newOrder)
        {
            // If the old order has no row, the new order gets no row either.
            OrderListFormItem item;
            if (OrderItemMap.TryGetValue(oldOrder, out item))
            {
                item.Order = newOrder;
                OrderItemMap.Remove(oldOrder);
                OrderItemMap[newOrder] = item;
            }
        }

        /// <summary>
        /// Keys on the order itself. The factory creates the row item and adds it to the binding
        /// list, so the grid row appears when the map entry is created.
        /// </summary>
        private void AddOrder(Order order)
        {
            OrderItemMap.GetOrAdd(order, order1 =>
            {
                var item = new OrderListFormItem(order1, this);
                _underlyingSource.Add(item);
                return item;
            });
        }

        /// <summary>
        /// Removes the row from the binding list first and then drops the map entry.
        /// </summary>
        private void RemoveOrder(Order order)
        {
            OrderListFormItem item;
            if (OrderItemMap.TryGetValue(order, out item))
            {
                _underlyingSource.Remove(item);
                OrderItemMap.Remove(order);
            }
        }

        /// <summary>
        /// Adds a 3-pixel bottom gap to the upper panel only while the lower panel is shown, and
        /// keeps the current top padding.
        /// </summary>
        private void splitContainerPanel2_VisibleChanged(object sender, EventArgs e)
        {
            mainSplitContainer.Panel1.Padding = new Padding(0, mainSplitContainer.Panel1.Padding.Top, 0, mainSplitContainer.Panel2Collapsed ? 0 : 3);
        }

        /// <summary>
        /// Adds a 10-pixel top gap while the modifier control is visible, and keeps the current
        /// bottom padding.
        /// </summary>
        private void orderModifierControl_VisibleChanged(object sender, EventArgs e)
        {
            mainSplitContainer.Panel1.Padding = new Padding(0, orderModifierControl.Visible ? 10 : 0, 0, mainSplitContainer.Panel1.Padding.Bottom);
        }

        private void txtRename_TextChanged(object sender, EventArgs e)
        {
            Text = txtRename.Text;
        }

        /// <summary>
        /// Column widths are multiplied by 1.5 when large text is turned on and by 1/1.5 when it is
        /// turned off. The result is truncated to an int, so 101 becomes 151 and then goes back to
        /// 100. ToolStripMenuItem raises CheckedChanged only when the check actually changes, so
        /// the scaling alternates.
        /// </summary>
        private void largeTextToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
        {
            var large = largeTextToolStripMenuItem.Checked;
            pnlPNL.Large = large;
            fillPanel.Large = large;
            var font = large ? _largeFontSize : _smallFontSize;
            var scale = large ? 1.5f : (1 / 1.5f);

            // Width, font and row height changes are grouped between BeginUpdate and EndUpdate.
            dataGridView.BeginUpdate();
            foreach (DataGridViewColumn column in dataGridView.Columns)
            {
                column.Width = (int)(column.Width * scale);
            }

            {
                // Keeps the current font family and style and changes only the size, so bold text
                // survives a size change.
                var oldFont = dataGridView.DefaultCellStyle.Font;
                var newFont = new Font(oldFont.FontFamily, font, oldFont.Style);
                dataGridView.DefaultCellStyle.Font = newFont;
                dataGridView.ColumnHeadersDefaultCellStyle.Font = newFont;
                // Rows take the text's height, as Mono draws no text that does not fit its row.
                dataGridView.RowTemplate.Height = newFont.Height + 9;
                // Rows that already exist keep their old height, so each one is set to the new
                // template height.
                foreach (DataGridViewRow row in dataGridView.Rows) row.Height = dataGridView.RowTemplate.Height;
                dataGridView.EndUpdate(true);
            }
        }

        /// <summary>
        /// Builds the font from the current one with the style set to exactly Bold or Regular, so
        /// any other style flags are dropped.
        /// </summary>
        private void boldTextToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
        {
            pnlPNL.Bold = boldTextToolStripMenuItem.Checked;
            fillPanel.Bold = boldTextToolStripMenuItem.Checked;
            var font = new Font(dataGridView.DefaultCellStyle.Font, boldTextToolStripMenuItem.Checked ? FontStyle.Bold : FontStyle.Regular);
            dataGridView.DefaultCellStyle.Font = font;
            dataGridView.ColumnHeadersDefaultCellStyle.Font = font;
            dataGridView.Invalidate(); // Mono's grid does not repaint for a new font by itself
        }

        private void bidAskSettleToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
        {
            pnlPNL.BidAsk = bidAskSettleToolStripMenuItem.Checked;
        }

        private void fIFOLIFOToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
        {
            pnlPNL.FIFO = fIFOLIFOToolStripMenuItem.Checked;
        }

        /// <summary>
        /// The selection colors are set to match the normal colors, so selecting a row does not
        /// change how its cells are colored. SelectionBackColor is set only for the status column
        /// and for stale instrument cells.
        /// </summary>
        private void dataGridView_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            var order = (OrderListFormItem)dataGridView.Rows[e.RowIndex].DataBoundItem;
            bool isBuy = order.Side == Side.Buy;
            Color backColor;
            Color foreColor;

            if (e.ColumnIndex == statusDataGridViewTextBoxColumn.Index)
            {
                switch (order.Order.Status)
                {
                    case OrderStatus.Acknowledged:
                        // Buy orders use a blue scheme and sell orders a red one. Pending orders
                        // get lighter versions of the same colors.
                        backColor = isBuy ? Color.Blue : Color.Red;
                        foreColor = Color.White;
                        break;
                    case OrderStatus.Filled:
                        backColor = Color.Green;
                        foreColor = Color.White;
                        break;
                    case OrderStatus.PendingAcknowledgement:
                        backColor = isBuy ? Color.Turquoise : Color.Orange;
                        foreColor = Color.Black;
                        break;
                    case OrderStatus.Expired:
                        backColor = Color.Black;
                        foreColor = Color.White;
                        break;
                    case OrderStatus.Suspended:
                        backColor = Color.Black;
                        foreColor = Color.Red;
                        break;
                    case OrderStatus.CancelReject:
                        // fall through
                    case OrderStatus.ReplaceReject:
                        backColor = Color.Purple;
                        foreColor = Color.White;
                        break;
                    // Any status not listed above is shown as black text on white.
                    default:
                        backColor = Color.White;
                        foreColor = Color.Black;
                        break;
                }
                e.CellStyle.SelectionBackColor = backColor;
            }
            else if (e.ColumnIndex == instrumentSourceDataGridViewTextBoxColumn.Index && order.IsStale)
            {
                backColor = Color.Black;
                foreColor = Color.Red;
                e.CellStyle.SelectionBackColor = backColor;
            }
            else
            {
                // Every other cell shows the side as text color: blue for Buy and red for anything
                // else.
                backColor = Color.White;
                foreColor = isBuy ? Color.Blue : Color.Red;
            }

            e.CellStyle.BackColor = backColor;
            e.CellStyle.ForeColor = foreColor;
            e.CellStyle.SelectionForeColor = foreColor;
        }

        /// <summary>
        /// Setting ThrowException rethrows grid data errors instead of letting the grid handle
        /// them.
        /// </summary>
        private void dataGridView_DataError(object sender, DataGridViewDataErrorEventArgs e)
        {
            e.ThrowException = true;
        }

        /// <summary>
        /// Passes the Orders of the selected rows to the modifier control as a new array on every
        /// selection change.
        /// </summary>
        private void dataGridView_SelectionChanged(object sender, EventArgs e)
        {
            orderModifierControl.SelectedOrderList =
                dataGridView.SelectedRows
                .Cast<DataGridViewRow>()
                .Select(row => ((OrderListFormItem) row.DataBoundItem).Order)
                .ToArray();
        }

        /// <summary>
        /// Builds a filter menu only for column header cells, where the row index is -1 and the
        /// column is a real column. Body cells and the top-left corner get no menu. The menu starts
        /// from the column's current filter criteria.
        /// </summary>
        private void dataGridView_CellContextMenuStripNeeded(object sender, DataGridViewCellContextMenuStripNeededEventArgs e)
        {
            if (e.RowIndex != -1 || e.ColumnIndex == -1) { return; }

            var columnIndex = e.ColumnIndex;
            var column = dataGridView.Columns[columnIndex];

            _filterContextMenu = new FilterContextMenu<OrderListFormItem>(_underlyingSource, column, dataGridView, _underlyingSource.GetFilterCriteria(column.DataPropertyName));
            e.ContextMenuStrip = _filterContextMenu.ContextMenuStrip;
        }

        /// <summary>
        /// At least one of the orders, fills or P&amp;L views must stay on. If all three are off,
        /// the orders item is checked again and this pass stops before changing any layout.
        /// </summary>
        private void RejiggerPanels(object sender, EventArgs e)
        {
            var showOrders = this.showOrdersToolStripMenuItem.Checked;
            var showOrderModifiers = this.showOrderModifiersToolStripMenuItem.Checked;
            var showFill = this.showFillBookToolStripMenuItem.Checked;
            var showPL = this.showPNLPanelToolStripMenuItem.Checked;

            if (!showOrders && !showFill && !showPL)
            {
                showOrdersToolStripMenuItem.Checked = true;
                return;
            }

            // The modifier control can be shown only together with the orders grid, and its menu
            // item is disabled while the orders grid is hidden.
            orderModifierControl.Visible = showOrders && showOrderModifiers;
            showOrderModifiersToolStripMenuItem.Enabled = showOrders;
            mainSplitContainer.Panel1Collapsed = !showOrders;
            mainSplitContainer.Panel2Collapsed = !(showFill || showPL);

            // A panel is initialized before it is uncollapsed and uninitialized after it is
            // collapsed. A hidden panel therefore holds no Underlying list, which is why WItem
            // skips its data.
            if (showFill)
            {
                fillPanel.Initialize();
            }
            nestedSplitContainer.Panel1Collapsed = !showFill;
            if (!showFill)
            {
                fillPanel.Uninitialize();
            }

            if (showPL)
            {
                // The P&L panel is built from the same binding list as the orders grid.
                pnlPNL.Initialize(_underlyingSource);
            }
            nestedSplitContainer.Panel2Collapsed = !showPL;
            if (!showPL)
            {
                pnlPNL.Uninitialize();
            }

            _dontSmashPanelOnLoad = true;
        }

        /// <summary>
        /// Double-clicking a data row opens a depth window for that row's instrument and account,
        /// centered on its limit price. Header clicks, with row index -1, are ignored.
        /// </summary>
        private void dataGridView_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex == -1) { return; }

            var thing = (OrderListFormItem)dataGridView.Rows[e.RowIndex].DataBoundItem;

            var form = new InstrumentDepthForm(thing.Instrument, thing.Account);
            form.SelectedAccount = thing.Account;
            form.CenterOnPrice(thing.LimitPrice);
            form.Show();
        }

        /// <summary>
        /// The check stops the title and the rename box from updating each other in a loop.
        /// </summary>
        private void OrderListForm_TextChanged(object sender, EventArgs e)
        {
            if (txtRename.Text != Text)
            {
                txtRename.Text = Text;
            }
        }

        private void showOnlyTodaysFillsToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
        {
            ShowOnlyToday = showOnlyTodaysFillsToolStripMenuItem.Checked;
        }

        /// <summary>
        /// Turning this on filters ChangeTime to a range from today's midnight to the next midnight
        /// and then applies the filter. Turning it off only removes that filter.
        /// </summary>
        public bool ShowOnlyToday
        {
            get
            {
                return _showOnlyToday;
            }
            private set
            {
                _showOnlyToday = value;

                if (_showOnlyToday)
                {
                    // Any earlier ChangeTime filter is removed first, so only the range for the
                    // current day applies.
                    _underlyingSource.RemoveFilter("ChangeTime");
                    DateTime today = DateTime.Today.Date;
                    DateTime tomorrow = today + TimeSpan.FromDays(1);
                    _underlyingSource.AddFilter("ChangeTime", new InclusiveRangeFilterCriterion<DateTime>(today, tomorrow));
                    _underlyingSource.ApplyFilter();
                }
                else
                {
                    _underlyingSource.RemoveFilter("ChangeTime");
                }
            }
        }        

        /// <summary>
        /// Opens a new, independent position manager window on each click.
        /// </summary>
        private void showPositionManagerToolStripMenuItem_Click(object sender, EventArgs e)
        {
            new PositionManagerForm().Show();
        }

        #endregion
    }
}
