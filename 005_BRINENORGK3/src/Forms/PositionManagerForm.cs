using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.GK3.Controls;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Position Manager: the positions saved on the account service. Choosing one shows its fills
    /// and their P&L at today's prices; the fills of this session can be saved as a new position,
    /// and a saved one deleted.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class PositionManagerForm : Form
    {
        private ListBox lstPositions;
        private ListView lvFills;
        private PNLPanel pnlPNL;
        private TextBox txtName;
        private Button btnSave;
        private Button btnDelete;
        private Button btnRefresh;
        private CheckBox chkBidAsk;
        private CheckBox chkFIFO;

        public PositionManagerForm()
        {
            InitializeComponent();
            RefreshPositions();
        }

        private SavedPositionDataItem SelectedPosition
        {
            get { return (SavedPositionDataItem)lstPositions.SelectedItem; }
        }

        private void RefreshPositions()
        {
            string error;
            JALVANEX.UserSession.Position[] positions;
            try
            {
                positions = Program.UserSession.GetPositionList(out error);
            }
            catch (Exception exception)
            {
                positions = null;
                error = exception.Message;
            }
            lstPositions.Items.Clear();
            lstPositions_SelectedIndexChanged(lstPositions, EventArgs.Empty); // Mono's list raises none on Clear
            if (positions == null)
            {
                MessageBox.Show(this, "Could not read the saved positions: " + error, Text);
                return;
            }
            foreach (var position in positions)
                lstPositions.Items.Add(new SavedPositionDataItem(position.name, position.positionID));
        }

        private void lstPositions_SelectedIndexChanged(object sender, EventArgs e)
        {
            lvFills.Items.Clear();
            btnDelete.Enabled = SelectedPosition != null;
            if (SelectedPosition == null)
            {
                pnlPNL.Uninitialize();
                return;
            }
            string error;
            JALVANEX.UserSession.Fill[] fills = Program.UserSession.GetFillsFromPosition(SelectedPosition.PositionID, out error);
            if (fills == null)
            {
                MessageBox.Show(this, "Could not read the position's fills: " + error, Text);
                return;
            }
            List<SavedPositionFill> savedFills = fills.Select(SavedPositionFill.ConvertFromUserSessionFill).ToList();
            foreach (SavedPositionFill fill in savedFills)
                lvFills.Items.Add(new ListViewItem(new[]
                {
                    fill.Time.ToLocalTime().ToString("yyyy/MM/dd HH:mm:ss"), SavedPositionFill.InstrumentNameToString(fill.InstrumentIdentifier).Replace('\n', ' '),
                    fill.Account.Text, fill.Side.ToString(), fill.Quantity.ToString(), fill.PriceString ?? fill.PriceDecimal.ToString()
                }));
            pnlPNL.Initialize(savedFills);
        }

        /// <summary>Every fill of this session's orders, as the account service keeps them.</summary>
        private static JALVANEX.UserSession.Fill[] SessionFills()
        {
            var fills = new List<JALVANEX.UserSession.Fill>();
            foreach (Order order in Program.Orders.Consume(view => view.ToList()))
            {
                ICollection<FillData> orderFills;
                using (order.SubscribeFills((sender, e) => { }, out orderFills)) { }
                fills.AddRange(orderFills.Select(fill => SavedPositionFill.ConvertToUserSessionFill(new SavedPositionFill(order.NativeOrderID, fill.Key,
                    fill.Time, order.Instrument.Identifier, order.Account, fill.Side, fill.Quantity, (double)fill.Price.Decimal, fill.Price.ToString(),
                    order.Instrument.Source))));
            }
            return fills.ToArray();
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            string name = txtName.Text.Trim(), error;
            if (name.Length == 0)
            {
                MessageBox.Show(this, "Give the position a name.", Text);
                return;
            }
            if (!Program.UserSession.SavePosition(name, SessionFills(), out error))
            {
                MessageBox.Show(this, "Could not save the position: " + error, Text);
                return;
            }
            txtName.Clear();
            RefreshPositions();
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            string error;
            if (SelectedPosition == null) return;
            if (!Program.UserSession.DeletePosition(SelectedPosition.PositionID, out error))
                MessageBox.Show(this, "Could not delete the position: " + error, Text);
            RefreshPositions();
        }

        private void InitializeComponent()
        {
            lstPositions = new ListBox();
            lvFills = new ListView();
            pnlPNL = new PNLPanel();
            txtName = new TextBox();
            btnSave = new Button();
            btnDelete = new Button();
            btnRefresh = new Button();
            chkBidAsk = new CheckBox();
            chkFIFO = new CheckBox();
            var pnlLeft = new Panel();
            var pnlButtons = new FlowLayoutPanel();
            var split = new SplitContainer();
            SuspendLayout();
            lstPositions.DisplayMember = "Name";
            lstPositions.Dock = DockStyle.Fill;
            lstPositions.SelectedIndexChanged += lstPositions_SelectedIndexChanged;
            pnlLeft.Dock = DockStyle.Left;
            pnlLeft.Width = 200;
            pnlLeft.Controls.Add(lstPositions);
            foreach (var column in new[] { Tuple.Create("Time", 130), Tuple.Create("Instrument", 180), Tuple.Create("Account", 90), Tuple.Create("Side", 50), Tuple.Create("Qty", 50), Tuple.Create("Price", 80) })
                lvFills.Columns.Add(column.Item1, column.Item2);
            lvFills.Dock = DockStyle.Fill;
            lvFills.FullRowSelect = true;
            lvFills.View = View.Details;
            pnlPNL.Dock = DockStyle.Fill;
            pnlPNL.PositionManagerMode = true;
            split.Dock = DockStyle.Fill;
            split.Orientation = Orientation.Horizontal;
            split.Panel1.Controls.Add(lvFills);
            split.Panel2.Controls.Add(pnlPNL);
            pnlButtons.Dock = DockStyle.Bottom;
            pnlButtons.Height = 32;
            txtName.Width = 150;
            btnSave.Text = "Save Session Fills As";
            btnSave.AutoSize = true;
            btnSave.Click += btnSave_Click;
            btnDelete.Text = "Delete";
            btnDelete.Enabled = false;
            btnDelete.Click += btnDelete_Click;
            btnRefresh.Text = "Refresh";
            btnRefresh.Click += (sender, e) => RefreshPositions();
            chkBidAsk.Text = "Bid/Ask";
            chkBidAsk.AutoSize = true;
            chkBidAsk.CheckedChanged += (sender, e) => pnlPNL.BidAsk = chkBidAsk.Checked;
            chkFIFO.Text = "FIFO";
            chkFIFO.AutoSize = true;
            chkFIFO.CheckedChanged += (sender, e) => pnlPNL.FIFO = chkFIFO.Checked;
            pnlButtons.Controls.AddRange(new Control[] { txtName, btnSave, btnDelete, btnRefresh, chkBidAsk, chkFIFO });
            ClientSize = new Size(900, 480);
            Controls.Add(split);
            Controls.Add(pnlLeft);
            Controls.Add(pnlButtons);
            Name = "PositionManagerForm";
            Text = "Position Manager";
            ResumeLayout(false);
        }
    }
}
