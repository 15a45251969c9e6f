using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using BRINENOR.GK3.Enumeration;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// The depth ladder of one instrument: a row per price tick, with the bid quantities in the
    /// Buy column, the ask quantities in the Sell column and the last trade in the Last column.
    /// The user's working orders show beside the quantities in brackets. A left click in the Buy
    /// or Sell column places a limit order at that row's price (quantity, account and time in
    /// force from the top panel); a right click cancels the working orders on that side at that
    /// price. The wheel scrolls the ladder; ResetCenterTick (a middle click) centres it on the
    /// market again. The bottom panel shows the working totals and cancels all.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class InstrumentDepthControl : UserControl
    {
        /// <summary>A double-buffered surface for the ladder.</summary>
        private sealed class LadderPanel : Panel
        {
            public LadderPanel()
            {
                DoubleBuffered = true;
                ResizeRedraw = true;
            }
        }

        private enum Column { Buy, Price, Sell, Last, None }

        private IInstrument _instrument;
        private DepthLists _depth;
        private Price _centerPrice;
        private TextSize _textSize = TextSize.Regular;
        private bool _showImplied = true;
        private bool _repaintPending;
        private int _buyColumnWidth = 70, _priceColumnWidth = 80, _sellColumnWidth = 70, _lastColumnWidth = 45;
        private Color _buyColumnBackColor = Color.AliceBlue, _sellColumnBackColor = Color.MistyRose;
        private Color _priceColumnBackColor = Color.Gainsboro, _priceColumnForeColor = Color.Black;
        private Color _buyHighlightBackColor = Color.RoyalBlue, _buyHighlightForeColor = Color.White;
        private Color _sellHighlightBackColor = Color.Firebrick, _sellHighlightForeColor = Color.White;

        private Panel pnlTop;
        private AccountList cmbAccount;
        private NumericUpDown nudQuantity;
        private ComboBox cmbTimeInForce;
        private LadderPanel pnlLadder;
        private Panel pnlBottom;
        private Label lblWorking;
        private Button btnCancelAll;

        public InstrumentDepthControl()
        {
            InitializeComponent();
            ApplyTextSize();
        }

        /// <summary>Raised when the text size changes the least size that the ladder needs.</summary>
        public event EventHandler MinimumSizeChanged;

        public override Size MinimumSize
        {
            get { return base.MinimumSize; }
            set
            {
                if (base.MinimumSize == value) return;
                base.MinimumSize = value;
                MinimumSizeChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IInstrument Instrument
        {
            get { return _instrument; }
            set
            {
                if (_instrument == value) return;
                if (_instrument != null) Unhook(_instrument);
                _instrument = value;
                _depth = null;
                cmbTimeInForce.Items.Clear();
                if (_instrument != null)
                {
                    Hook(_instrument);
                    _depth = _instrument.Depth;
                    cmbAccount.AccountProvider = _instrument.AccountProvider;
                    // An adapter that tells no times in force (XTAPI) leaves the list null.
                    foreach (TimeInForce timeInForce in _instrument.SupportedTimesInForce ?? Enumerable.Empty<TimeInForce>())
                        cmbTimeInForce.Items.Add(timeInForce);
                    if (cmbTimeInForce.Items.Count == 0) cmbTimeInForce.Items.Add(TimeInForce.GTC);
                    cmbTimeInForce.SelectedIndex = 0;
                    if (!_centerPrice.IsValid || _centerPrice.Instrument != _instrument) ResetCenterTick();
                }
                else
                    cmbAccount.AccountProvider = null;
                UpdateWorking();
                pnlLadder.Invalidate();
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Account SelectedAccount
        {
            get { return cmbAccount.SelectedAccount; }
            set { cmbAccount.SelectedAccount = value; }
        }

        /// <summary>The price of the middle row.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Price CenterPrice
        {
            get { return _centerPrice; }
            set
            {
                _centerPrice = value;
                pnlLadder.Invalidate();
            }
        }

        public void CenterOnPrice(Price price)
        {
            if (price.IsValid) CenterPrice = price;
        }

        /// <summary>Centres the ladder on the market: the middle of bid and ask, or the one there is, or the last trade.</summary>
        public void ResetCenterTick()
        {
            if (_instrument == null) return;
            Price bid = _instrument.MergedBid, ask = _instrument.MergedAsk, last = _instrument.Last;
            if (bid.IsValid && ask.IsValid)
                CenterPrice = bid + (int)((Ticks(ask) - Ticks(bid)) / 2);
            else if (bid.IsValid || ask.IsValid)
                CenterPrice = bid.IsValid ? bid : ask;
            else if (last.IsValid)
                CenterPrice = last;
        }

        public TextSize TextSize
        {
            get { return _textSize; }
            set
            {
                _textSize = value;
                ApplyTextSize();
            }
        }

        /// <summary>Whether the quantities include implied ones, or only direct ones.</summary>
        public bool ShowImplied
        {
            get { return _showImplied; }
            set
            {
                _showImplied = value;
                pnlLadder.Invalidate();
            }
        }

        public bool TopPanelVisible
        {
            get { return pnlTop.Visible; }
            set { pnlTop.Visible = value; }
        }

        public bool BottomPanelVisible
        {
            get { return pnlBottom.Visible; }
            set { pnlBottom.Visible = value; }
        }

        public int BuyColumnWidth { get { return _buyColumnWidth; } set { _buyColumnWidth = value; ApplyTextSize(); } }
        public int PriceColumnWidth { get { return _priceColumnWidth; } set { _priceColumnWidth = value; ApplyTextSize(); } }
        public int SellColumnWidth { get { return _sellColumnWidth; } set { _sellColumnWidth = value; ApplyTextSize(); } }
        public int LastColumnWidth { get { return _lastColumnWidth; } set { _lastColumnWidth = value; ApplyTextSize(); } }

        public Color BuyColumnBackColor { get { return _buyColumnBackColor; } set { _buyColumnBackColor = value; pnlLadder.Invalidate(); } }
        public Color SellColumnBackColor { get { return _sellColumnBackColor; } set { _sellColumnBackColor = value; pnlLadder.Invalidate(); } }
        public Color PriceColumnBackColor { get { return _priceColumnBackColor; } set { _priceColumnBackColor = value; pnlLadder.Invalidate(); } }
        public Color PriceColumnForeColor { get { return _priceColumnForeColor; } set { _priceColumnForeColor = value; pnlLadder.Invalidate(); } }
        public Color BuyHighlightBackColor { get { return _buyHighlightBackColor; } set { _buyHighlightBackColor = value; pnlLadder.Invalidate(); } }
        public Color BuyHighlightForeColor { get { return _buyHighlightForeColor; } set { _buyHighlightForeColor = value; pnlLadder.Invalidate(); } }
        public Color SellHighlightBackColor { get { return _sellHighlightBackColor; } set { _sellHighlightBackColor = value; pnlLadder.Invalidate(); } }
        public Color SellHighlightForeColor { get { return _sellHighlightForeColor; } set { _sellHighlightForeColor = value; pnlLadder.Invalidate(); } }

        public void SetColors(Color buyColumnBack, Color sellColumnBack, Color priceColumnBack, Color priceColumnFore,
            Color sellHighlightBack, Color buyHighlightBack, Color buyHighlightFore, Color sellHighlightFore)
        {
            _buyColumnBackColor = buyColumnBack;
            _sellColumnBackColor = sellColumnBack;
            _priceColumnBackColor = priceColumnBack;
            _priceColumnForeColor = priceColumnFore;
            _sellHighlightBackColor = sellHighlightBack;
            _buyHighlightBackColor = buyHighlightBack;
            _buyHighlightForeColor = buyHighlightFore;
            _sellHighlightForeColor = sellHighlightFore;
            pnlLadder.Invalidate();
        }

        #region Instrument events

        private void Hook(IInstrument instrument)
        {
            instrument.DepthUpdated += Instrument_DepthUpdated;
            instrument.Updated += Instrument_Changed;
            instrument.OrderAdded += Instrument_OrderChanged;
            instrument.OrderStatusUpdated += Instrument_OrderChanged;
            instrument.OrderUpdated += Instrument_OrderChanged;
            instrument.OrderFilled += Instrument_OrderChanged;
        }

        private void Unhook(IInstrument instrument)
        {
            instrument.DepthUpdated -= Instrument_DepthUpdated;
            instrument.Updated -= Instrument_Changed;
            instrument.OrderAdded -= Instrument_OrderChanged;
            instrument.OrderStatusUpdated -= Instrument_OrderChanged;
            instrument.OrderUpdated -= Instrument_OrderChanged;
            instrument.OrderFilled -= Instrument_OrderChanged;
        }

        private void Instrument_DepthUpdated(object sender, InstrumentDepthUpdatedEventArgs e)
        {
            _depth = e.Depth;
            PostRepaint();
        }

        private void Instrument_Changed(object sender, EventArgs e)
        {
            PostRepaint();
        }

        private void Instrument_OrderChanged(object sender, OrderEventArgs e)
        {
            PostRepaint();
        }

        /// <summary>Market data comes on the adapter's thread; at most one repaint waits on the UI thread.</summary>
        private void PostRepaint()
        {
            if (_repaintPending || !IsHandleCreated) return;
            _repaintPending = true;
            this.Post(() =>
            {
                _repaintPending = false;
                if (_instrument != null && !_centerPrice.IsValid) ResetCenterTick();
                UpdateWorking();
                pnlLadder.Invalidate();
            });
        }

        #endregion

        #region Ladder

        private int RowHeight
        {
            get { return pnlLadder.Font.Height + 4; }
        }

        private long Ticks(Price price)
        {
            return (long)Math.Round((double)price.Decimal / _instrument.PriceIncrement);
        }

        /// <summary>The price of a row, counting from the top.</summary>
        private Price RowPrice(int row)
        {
            int centerRow = pnlLadder.ClientSize.Height / RowHeight / 2;
            return _instrument.GetPrice(_centerPrice, centerRow - row);
        }

        private Column ColumnAt(int x)
        {
            int[] widths = { _buyColumnWidth, _priceColumnWidth, _sellColumnWidth, _lastColumnWidth };
            for (int i = 0; i < widths.Length; i++)
            {
                if (x < widths[i]) return (Column)i;
                x -= widths[i];
            }
            return Column.None;
        }

        private Dictionary<long, uint> Quantities(SortedDictionary<Price, uint> side)
        {
            var quantities = new Dictionary<long, uint>();
            if (side != null)
                foreach (var level in side.ToList())
                    if (level.Key.IsValid) quantities[Ticks(level.Key)] = level.Value;
            return quantities;
        }

        private List<Order> WorkingOrders()
        {
            if (_instrument == null) return new List<Order>();
            return _instrument.Orders.Values.Where(order => order.SimpleStatus == SimpleOrderStatus.Working && order.LimitPrice.IsValid).ToList();
        }

        private void pnlLadder_Paint(object sender, PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            if (_instrument == null || !_centerPrice.IsValid || _instrument.PriceIncrement <= 0)
            {
                TextRenderer.DrawText(g, _instrument == null ? "No instrument" : "Waiting for prices", Font, pnlLadder.ClientRectangle,
                    SystemColors.GrayText, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
                return;
            }
            DepthLists depth = _depth;
            Dictionary<long, uint> bids = Quantities(depth == null ? null : _showImplied ? depth.MergedBid : depth.DirectBid);
            Dictionary<long, uint> asks = Quantities(depth == null ? null : _showImplied ? depth.MergedAsk : depth.DirectAsk);
            if (depth == null)
            {
                if (_instrument.MergedBid.IsValid) bids[Ticks(_instrument.MergedBid)] = _instrument.MergedBidQuantity;
                if (_instrument.MergedAsk.IsValid) asks[Ticks(_instrument.MergedAsk)] = _instrument.MergedAskQuantity;
            }
            List<Order> working = WorkingOrders();
            Price last = _instrument.Last;
            long lastTicks = last.IsValid ? Ticks(last) : long.MinValue;
            int rowHeight = RowHeight, rows = pnlLadder.ClientSize.Height / rowHeight + 1;
            using (var boldFont = new Font(pnlLadder.Font, FontStyle.Bold))
            {
                for (int row = 0; row < rows; row++)
                {
                    Price price = RowPrice(row);
                    if (!price.IsValid) continue;
                    long ticks = Ticks(price);
                    int y = row * rowHeight, x = 0;
                    uint bid, ask;
                    bool hasBid = bids.TryGetValue(ticks, out bid), hasAsk = asks.TryGetValue(ticks, out ask);
                    long myBuys = working.Where(o => o.Side == Side.Buy && Ticks(o.LimitPrice) == ticks).Sum(o => (long)o.WorkingQuantity);
                    long mySells = working.Where(o => o.Side == Side.Sell && Ticks(o.LimitPrice) == ticks).Sum(o => (long)o.WorkingQuantity);
                    DrawCell(g, pnlLadder.Font, new Rectangle(x, y, _buyColumnWidth, rowHeight), QuantityText(hasBid ? bid : 0, myBuys),
                        hasBid ? _buyHighlightBackColor : _buyColumnBackColor, hasBid ? _buyHighlightForeColor : ForeColor);
                    x += _buyColumnWidth;
                    DrawCell(g, ticks == lastTicks ? boldFont : pnlLadder.Font, new Rectangle(x, y, _priceColumnWidth, rowHeight), price.ToString(),
                        _priceColumnBackColor, _priceColumnForeColor);
                    x += _priceColumnWidth;
                    DrawCell(g, pnlLadder.Font, new Rectangle(x, y, _sellColumnWidth, rowHeight), QuantityText(hasAsk ? ask : 0, mySells),
                        hasAsk ? _sellHighlightBackColor : _sellColumnBackColor, hasAsk ? _sellHighlightForeColor : ForeColor);
                    x += _sellColumnWidth;
                    DrawCell(g, pnlLadder.Font, new Rectangle(x, y, _lastColumnWidth, rowHeight),
                        ticks == lastTicks && _instrument.LastQuantity > 0 ? _instrument.LastQuantity.ToString() : "", BackColor, ForeColor);
                }
            }
        }

        private static string QuantityText(uint quantity, long working)
        {
            string text = quantity > 0 ? quantity.ToString() : "";
            return working > 0 ? "(" + working + ") " + text : text;
        }

        private static void DrawCell(Graphics g, Font font, Rectangle bounds, string text, Color back, Color fore)
        {
            using (var brush = new SolidBrush(back)) g.FillRectangle(brush, bounds);
            g.DrawRectangle(SystemPens.ControlDark, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1);
            TextRenderer.DrawText(g, text, font, bounds, fore, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
        }

        private void pnlLadder_MouseDown(object sender, MouseEventArgs e)
        {
            if (_instrument == null || !_centerPrice.IsValid) return;
            Column column = ColumnAt(e.X);
            if (column != Column.Buy && column != Column.Sell) return;
            Side side = column == Column.Buy ? Side.Buy : Side.Sell;
            Price price = RowPrice(e.Y / RowHeight);
            if (!price.IsValid) return;
            if (e.Button == MouseButtons.Left)
                PlaceOrder(side, price);
            else if (e.Button == MouseButtons.Right)
                foreach (Order order in WorkingOrders().Where(o => o.Side == side && Ticks(o.LimitPrice) == Ticks(price)))
                    order.Cancel();
        }

        private void PlaceOrder(Side side, Price price)
        {
            Account account = SelectedAccount;
            if (!account.IsValid)
            {
                MessageBox.Show(this, "Choose an account first.", Text);
                return;
            }
            var order = new Order(_instrument, account, side, OrderType.Limit, (uint)nudQuantity.Value, OrderSource.Manual, null,
                price, default(Price), default(DateTime), (TimeInForce)cmbTimeInForce.SelectedItem, 0);
            if (!_instrument.NewOrder(order))
                MessageBox.Show(this, "The order could not be placed.", Text);
        }

        private void pnlLadder_MouseWheel(object sender, MouseEventArgs e)
        {
            if (_instrument == null || !_centerPrice.IsValid) return;
            CenterPrice = _instrument.GetPrice(_centerPrice, e.Delta > 0 ? 3 : -3);
        }

        private void btnCancelAll_Click(object sender, EventArgs e)
        {
            foreach (Order order in WorkingOrders()) order.Cancel();
        }

        private void UpdateWorking()
        {
            List<Order> working = WorkingOrders();
            lblWorking.Text = string.Format("Working: buy {0}, sell {1}",
                working.Where(o => o.Side == Side.Buy).Sum(o => (long)o.WorkingQuantity),
                working.Where(o => o.Side == Side.Sell).Sum(o => (long)o.WorkingQuantity));
        }

        /// <summary>The font follows the text size, and the least size follows the font and the column widths.</summary>
        private void ApplyTextSize()
        {
            float size = _textSize == TextSize.Large ? 12f : _textSize == TextSize.Small ? 7f : 9f;
            pnlLadder.Font = new Font("Arial", size, FontStyle.Regular);
            MinimumSize = new Size(_buyColumnWidth + _priceColumnWidth + _sellColumnWidth + _lastColumnWidth,
                pnlTop.Height + pnlBottom.Height + 20 * RowHeight);
            pnlLadder.Invalidate();
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && _instrument != null)
            {
                Unhook(_instrument);
                _instrument = null;
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            pnlTop = new Panel();
            cmbAccount = new AccountList();
            nudQuantity = new NumericUpDown();
            cmbTimeInForce = new ComboBox();
            pnlLadder = new LadderPanel();
            pnlBottom = new Panel();
            lblWorking = new Label();
            btnCancelAll = new Button();
            SuspendLayout();
            pnlTop.Dock = DockStyle.Top;
            pnlTop.Height = 54;
            cmbAccount.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbAccount.Location = new Point(0, 2);
            cmbAccount.Size = new Size(150, 21);
            nudQuantity.Location = new Point(0, 28);
            nudQuantity.Size = new Size(70, 20);
            nudQuantity.Minimum = 1;
            nudQuantity.Maximum = 1000000;
            cmbTimeInForce.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbTimeInForce.Location = new Point(76, 28);
            cmbTimeInForce.Size = new Size(74, 21);
            pnlTop.Controls.AddRange(new Control[] { cmbAccount, nudQuantity, cmbTimeInForce });
            pnlLadder.Dock = DockStyle.Fill;
            pnlLadder.Paint += pnlLadder_Paint;
            pnlLadder.MouseDown += pnlLadder_MouseDown;
            pnlLadder.MouseWheel += pnlLadder_MouseWheel;
            pnlLadder.MouseEnter += (sender, e) => pnlLadder.Focus();
            pnlBottom.Dock = DockStyle.Bottom;
            pnlBottom.Height = 28;
            lblWorking.Location = new Point(0, 6);
            lblWorking.Size = new Size(150, 18);
            btnCancelAll.Text = "Cancel All";
            btnCancelAll.Location = new Point(152, 2);
            btnCancelAll.Size = new Size(80, 23);
            btnCancelAll.Click += btnCancelAll_Click;
            pnlBottom.Controls.AddRange(new Control[] { lblWorking, btnCancelAll });
            Controls.Add(pnlLadder);
            Controls.Add(pnlTop);
            Controls.Add(pnlBottom);
            Name = "InstrumentDepthControl";
            Size = new Size(265, 480);
            ResumeLayout(false);
        }
    }
}
