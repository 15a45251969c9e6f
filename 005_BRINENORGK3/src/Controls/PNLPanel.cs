using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Forms;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// Profit and loss per instrument and account, from fills: those of the orders in the order
    /// book's list, or, in position manager mode, those of a saved position. Buys and sells are
    /// matched first in, first out (FIFO), or last in, first out; matched lots give the realized
    /// P&L, the rest is marked at the bid or ask (BidAsk) or else at the settle (the last trade
    /// when there is none), times the instrument's multiplier. The figures are worked out again
    /// every second, so new fills and moving prices show.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class PNLPanel : UserControl
    {
        /// <summary>A fill as P&L needs it.</summary>
        private struct PNLFill
        {
            public string Key;
            public IInstrument Instrument;
            public string Description;
            public Account Account;
            public Side Side;
            public uint Quantity;
            public double Price;
            public DateTime Time;
        }

        private SuperBindingList<OrderListFormItem> _orders;
        private List<SavedPositionFill> _savedFills;
        private SuperBindingList<PNLDataItem> _items;
        private readonly Dictionary<string, PNLDataItem> _itemsByKey = new Dictionary<string, PNLDataItem>();
        private readonly Timer _timer;
        private readonly float _smallFontSize;
        private bool _bidAsk, _fifo, _bold, _large;
        private DataGridViewThrottledPaint dgvPNL;
        private FilterContextMenu<PNLDataItem> _filterContextMenu;

        public PNLPanel()
        {
            InitializeComponent();
            _smallFontSize = dgvPNL.DefaultCellStyle.Font.Size;
            _timer = new Timer { Interval = 1000 };
            _timer.Tick += (sender, e) => Recalculate();
        }

        public DataGridView DataGridView
        {
            get { return dgvPNL; }
        }

        public SuperBindingList<PNLDataItem> Underlying
        {
            get { return _items; }
        }

        /// <summary>Shows the P&L of a saved position's fills rather than of the order book.</summary>
        public bool PositionManagerMode { get; set; }

        public bool BidAsk
        {
            get { return _bidAsk; }
            set { _bidAsk = value; Recalculate(); }
        }

        public bool FIFO
        {
            get { return _fifo; }
            set { _fifo = value; Recalculate(); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Bold
        {
            get { return _bold; }
            set
            {
                _bold = value;
                SetFont(dgvPNL.DefaultCellStyle.Font.Size);
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Large
        {
            get { return _large; }
            set
            {
                if (_large == value) return;
                _large = value;
                foreach (DataGridViewColumn column in dgvPNL.Columns)
                    column.Width = (int)(column.Width * (value ? 1.5f : 1 / 1.5f));
                SetFont(value ? _smallFontSize * 1.5f : _smallFontSize);
            }
        }

        private void SetFont(float size)
        {
            var font = new Font(dgvPNL.DefaultCellStyle.Font.FontFamily, size, _bold ? FontStyle.Bold : FontStyle.Regular);
            dgvPNL.DefaultCellStyle.Font = font;
            dgvPNL.ColumnHeadersDefaultCellStyle.Font = font;
            dgvPNL.RowTemplate.Height = font.Height + 9;
            foreach (DataGridViewRow row in dgvPNL.Rows) row.Height = dgvPNL.RowTemplate.Height;
            dgvPNL.Invalidate();
        }

        /// <summary>Shows the P&L of the orders in the given list (as it is filtered).</summary>
        public void Initialize(SuperBindingList<OrderListFormItem> orders)
        {
            Uninitialize();
            _orders = orders;
            Start();
        }

        /// <summary>Shows the P&L of a saved position's fills (position manager mode).</summary>
        public void Initialize(IEnumerable<SavedPositionFill> fills)
        {
            Uninitialize();
            PositionManagerMode = true;
            _savedFills = fills.ToList();
            Start();
        }

        private void Start()
        {
            _items = new SuperBindingList<PNLDataItem>();
            dgvPNL.DataSource = _items;
            Recalculate();
            _timer.Start();
        }

        public void Uninitialize()
        {
            _timer.Stop();
            _orders = null;
            _savedFills = null;
            _itemsByKey.Clear();
            dgvPNL.DataSource = null;
            _items = null;
        }

        private IEnumerable<PNLFill> Fills()
        {
            if (_savedFills != null)
            {
                foreach (SavedPositionFill fill in _savedFills)
                {
                    IInstrument instrument = Program.Instruments.Consume(view => view.FirstOrDefault(i => i.Identifier.Equals(fill.InstrumentIdentifier)));
                    yield return new PNLFill
                    {
                        Key = fill.FillKey, Instrument = instrument, Description = instrument != null ? instrument.ShortDescription : fill.InstrumentIdentifier.ToString(),
                        Account = fill.Account, Side = fill.Side, Quantity = fill.Quantity, Price = fill.PriceDecimal, Time = fill.Time
                    };
                }
                yield break;
            }
            foreach (Order order in _orders.Select(item => item.Order).Where(order => order != null).Distinct().ToList())
            {
                ICollection<FillData> fills;
                using (order.SubscribeFills((sender, e) => { }, out fills)) { }
                foreach (FillData fill in fills)
                    yield return new PNLFill
                    {
                        Key = fill.Key, Instrument = order.Instrument, Description = order.Instrument.ShortDescription, Account = order.Account,
                        Side = fill.Side, Quantity = fill.Quantity, Price = (double)fill.Price.Decimal, Time = fill.Time
                    };
            }
        }

        /// <summary>Works the figures out again and updates the rows in place, so sorting and filters stay.</summary>
        private void Recalculate()
        {
            if (_items == null) return;
            var seen = new HashSet<string>();
            foreach (var group in Fills().GroupBy(fill => fill.Description + "\n" + fill.Account.Identifier))
            {
                seen.Add(group.Key);
                PNLDataItem item;
                if (!_itemsByKey.TryGetValue(group.Key, out item))
                {
                    PNLFill first = group.First();
                    item = new PNLDataItem(first.Description, first.Account);
                    _itemsByKey.Add(group.Key, item);
                    _items.Add(item);
                }
                item.Update(Calculate(group.GroupBy(fill => fill.Key).Select(fills => fills.First()).OrderBy(fill => fill.Time).ToList()));
            }
            foreach (string key in _itemsByKey.Keys.Where(key => !seen.Contains(key)).ToList())
            {
                _items.Remove(_itemsByKey[key]);
                _itemsByKey.Remove(key);
            }
        }

        private PNLDataItem.Figures Calculate(List<PNLFill> fills)
        {
            var figures = new PNLDataItem.Figures();
            IInstrument instrument = fills[0].Instrument;
            double multiplier = instrument != null && instrument.InstrumentMultiplier != 0 ? instrument.InstrumentMultiplier : 1;
            // Open lots, each a signed quantity (long positive, short negative) at a price.
            var lots = new List<KeyValuePair<long, double>>();
            double bought = 0, sold = 0;
            foreach (PNLFill fill in fills)
            {
                long signed = fill.Side == Side.Buy ? fill.Quantity : -(long)fill.Quantity;
                if (fill.Side == Side.Buy)
                {
                    figures.Bought += fill.Quantity;
                    bought += fill.Quantity * fill.Price;
                }
                else
                {
                    figures.Sold += fill.Quantity;
                    sold += fill.Quantity * fill.Price;
                }
                while (signed != 0 && lots.Count > 0 && Math.Sign(lots[0].Key) != Math.Sign(signed))
                {
                    int index = _fifo ? 0 : lots.Count - 1;
                    KeyValuePair<long, double> lot = lots[index];
                    long matched = Math.Min(Math.Abs(lot.Key), Math.Abs(signed));
                    figures.Realized += matched * (fill.Price - lot.Value) * Math.Sign(lot.Key) * multiplier;
                    long rest = lot.Key - matched * Math.Sign(lot.Key);
                    if (rest == 0) lots.RemoveAt(index);
                    else lots[index] = new KeyValuePair<long, double>(rest, lot.Value);
                    signed += matched * Math.Sign(lot.Key);
                }
                if (signed != 0) lots.Add(new KeyValuePair<long, double>(signed, fill.Price));
            }
            figures.Position = lots.Sum(lot => lot.Key);
            figures.AverageBuy = figures.Bought > 0 ? bought / figures.Bought : (double?)null;
            figures.AverageSell = figures.Sold > 0 ? sold / figures.Sold : (double?)null;
            figures.Mark = Mark(instrument, figures.Position);
            if (figures.Mark.HasValue)
                figures.Open = lots.Sum(lot => lot.Key * (figures.Mark.Value - lot.Value)) * multiplier;
            else if (figures.Position == 0)
                figures.Open = 0;
            return figures;
        }

        /// <summary>A long position is worth the bid, a short one the ask (BidAsk); else the settle, or the last trade.</summary>
        private double? Mark(IInstrument instrument, long position)
        {
            if (instrument == null) return null;
            Price mark = _bidAsk ? (position >= 0 ? instrument.MergedBid : instrument.MergedAsk) : instrument.Settle;
            if (!mark.IsValid) mark = instrument.Last;
            return mark.IsValid ? (double)mark.Decimal : (double?)null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Uninitialize();
                _timer.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            dgvPNL = new DataGridViewThrottledPaint();
            SuspendLayout();
            dgvPNL.AllowUserToAddRows = false;
            dgvPNL.AllowUserToDeleteRows = false;
            dgvPNL.AllowUserToOrderColumns = true;
            dgvPNL.AutoGenerateColumns = false;
            dgvPNL.BackgroundColor = Color.Gainsboro;
            dgvPNL.DefaultCellStyle.Font = new Font("Microsoft Sans Serif", 8.25F);
            dgvPNL.Dock = DockStyle.Fill;
            dgvPNL.ReadOnly = true;
            dgvPNL.RowHeadersVisible = false;
            dgvPNL.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            // Column headers get the filter menu, as in the fill panel; the order book saves and restores these filters.
            dgvPNL.CellContextMenuStripNeeded += (sender, e) =>
            {
                if (e.RowIndex != -1 || _items == null) return;
                DataGridViewColumn column = dgvPNL.Columns[e.ColumnIndex];
                _filterContextMenu = new FilterContextMenu<PNLDataItem>(_items, column, dgvPNL, _items.GetFilterCriteria(column.DataPropertyName));
                e.ContextMenuStrip = _filterContextMenu.ContextMenuStrip;
            };
            foreach (var column in new[]
            {
                Tuple.Create("Instrument", "Instrument", 180, ""), Tuple.Create("Account", "Account", 100, ""),
                Tuple.Create("Position", "Position", 70, ""), Tuple.Create("Bought", "Bought", 70, ""), Tuple.Create("Sold", "Sold", 70, ""),
                Tuple.Create("AverageBuy", "Avg Buy", 80, "N4"), Tuple.Create("AverageSell", "Avg Sell", 80, "N4"), Tuple.Create("Mark", "Mark", 80, "N4"),
                Tuple.Create("Realized", "Realized", 100, "N2"), Tuple.Create("Open", "Open", 100, "N2"), Tuple.Create("Total", "Total", 100, "N2")
            })
            {
                var gridColumn = new DataGridViewTextBoxColumn { DataPropertyName = column.Item1, HeaderText = column.Item2, Name = column.Item1, Width = column.Item3 };
                gridColumn.DefaultCellStyle.Format = column.Item4;
                dgvPNL.Columns.Add(gridColumn);
            }
            Controls.Add(dgvPNL);
            Name = "PNLPanel";
            Size = new Size(995, 189);
            ResumeLayout(false);
        }
    }

    /// <summary>A row of the P&L panel: one instrument and account.</summary>
    internal sealed class PNLDataItem : INotifyPropertyChanged
    {
        public struct Figures
        {
            public long Position;
            public uint Bought, Sold;
            public double? AverageBuy, AverageSell, Mark, Open;
            public double Realized;
        }

        private Figures _figures;

        public PNLDataItem(string instrument, Account account)
        {
            Instrument = instrument;
            Account = account;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public string Instrument { get; private set; }
        public Account Account { get; private set; }
        public long Position { get { return _figures.Position; } }
        public uint Bought { get { return _figures.Bought; } }
        public uint Sold { get { return _figures.Sold; } }
        public double? AverageBuy { get { return _figures.AverageBuy; } }
        public double? AverageSell { get { return _figures.AverageSell; } }
        public double? Mark { get { return _figures.Mark; } }
        public double Realized { get { return _figures.Realized; } }
        public double? Open { get { return _figures.Open; } }
        public double? Total { get { return _figures.Open.HasValue ? _figures.Realized + _figures.Open.Value : (double?)null; } }

        public void Update(Figures figures)
        {
            if (figures.Equals(_figures)) return;
            _figures = figures;
            PropertyChangedEventHandler handler = PropertyChanged;
            // Named changes, as a nameless one resets the whole list and leaves its filters as they were.
            if (handler != null)
                foreach (string name in new[] { "Position", "Bought", "Sold", "AverageBuy", "AverageSell", "Mark", "Realized", "Open", "Total" })
                    handler(this, new PropertyChangedEventArgs(name));
        }
    }
}
