using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Enumeration;

namespace BRINENOR.GK3.Forms
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal partial class BookStackerForm : Form, IStrategyForm
    {
        // Maximum order quantity per order
        private const int OrderQuantityMax = 1000;

        private BookStacker _strategy;

        /// <summary>
        ///     Gets the strategy for this form
        /// </summary>
        public BookStacker Strategy
        {
            get
            {
                return _strategy;
            }
            // The handlers are detached from the old instrument list before the strategy is
            // swapped, so a replaced or disposed strategy no longer calls back into this form.
            // GKParser follows the strategy, and the formula setters parse with it, so Strategy
            // must be assigned before any formula.
            private set
            {
                if (_strategy?.Instruments != null)
                {
                    // Unsubscribe from the previous list
                    _strategy.Instruments.PrimaryChanged -= instruments_ListChanged;
                    _strategy.Instruments.References.CollectionChanged -= instruments_ListChanged;
                }

                _strategy = value;

                if (_strategy != null)
                {
                    // Subscribe to the new list
                    _strategy.Instruments.PrimaryChanged += instruments_ListChanged;
                    _strategy.Instruments.References.CollectionChanged += instruments_ListChanged;
                    GKParser = _strategy.GKParser;
                }
                else
                {
                    GKParser = GKParser.Empty;
                }
            }
        }

        /// <summary>
        ///     Gets the strategy for this form
        /// </summary>
        StrategyBase IStrategyForm.Strategy { get { return _strategy; } }

        /// <summary>
        ///     The strategy behind this form
        /// </summary>
        public StrategyBase OriginalStrategy { get; private set; }

        /// <summary>
        ///     Makes this form readonly, disallowing all editing but allowing the user to still view the strategy's settings
        /// </summary>
        public void SetReadOnly()
        {
            // These controls edit values and are disabled but left visible, so the settings stay
            // readable.
            var enabledControls = new Control[]
            {
                txtName,
                cmbAccount,
                cmbType,
                nudOrderQty,
                chkDoNotInit,
                chkEnableBids,
                chkEnableOffers,
                chkFreeze,
                chkOffsetOnce,
                selectedInstrumentsControl
            };

            // These controls could change the strategy or open an editor, so they are hidden
            // entirely.
            var visibleControls = new Control[]
            {
                btnSave,
                btnSetPrimary,
                btnAddReference,
                btnRemove,
                btnInterval,
                btnLotSize,
                btnProfitTarget,
                btnMidpoint,
                instrumentPicker
            };

            btnCancel.Text = "Close";
            foreach (var c in enabledControls)
                c.Enabled = false;
            foreach (var c in visibleControls)
                c.Visible = false;
        }

        /// <summary>
        ///     Gets the gkparser for this strategy
        /// </summary>
        public GKParser GKParser { get; private set; }

        /// <summary>
        ///     Gets the interval function
        /// </summary>
        public Func<double> IntervalFunction { get; private set; }

        /// <summary>
        ///     Gets the value describing the formula for interval
        /// </summary>
        public string IntervalFormula
        {
            get
            {
                return _intervalFormula;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException(nameof(value));

                _intervalFormula = value;
                IntervalFunction = GKParser.Parser.Parse(_intervalFormula);
                // The interval is shown floored while the lot size below is rounded by the "0"
                // format. For a result of 2.7, this box shows "2" and the lot size box shows "3".
                txtInterval.Text = Math.Floor(IntervalFunction()).ToString();
            }
        }

        /// <summary>
        ///     Gets the lot size function
        /// </summary>
        public Func<double> LotSizeFunction { get; private set; }

        /// <summary>
        ///     Gets the value describing the formula for lot size
        /// </summary>
        public string LotSizeFormula
        {
            get
            {
                return _lotSizeFormula;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException(nameof(value));

                _lotSizeFormula = value;
                LotSizeFunction = GKParser.Parser.Parse(_lotSizeFormula);
                txtLotSize.Text = LotSizeFunction().ToString("0");
            }
        }

        /// <summary>
        ///     Gets the profit target function
        /// </summary>
        public Func<double> ProfitTargetFunction { get; private set; }

        /// <summary>
        ///     Gets the value describing the formula for profit target
        /// </summary>
        public string ProfitTargetFormula
        {
            get
            {
                return _profitTargetFormula;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException(nameof(value));

                _profitTargetFormula = value;
                ProfitTargetFunction = GKParser.Parser.Parse(_profitTargetFormula);
                txtProfitTarget.Text = ProfitTargetFunction().ToString();
            }
        }

        /// <summary>
        ///     Gets the midpoint function
        /// </summary>
        public Func<double> MidpointFunction { get; private set; }

        /// <summary>
        ///     Gets the value describing the formula for midpoint
        /// </summary>
        public string MidpointFormula
        {
            get
            {
                return _midpointFormula;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException(nameof(value));

                _midpointFormula = value;
                MidpointFunction = GKParser.Parser.Parse(_midpointFormula);
                txtMidpoint.Text = MidpointFunction().ToString();
            }
        }

        Point PopUpLocation = new Point(30, 85);
        Color _emptyNameColor;
        string _intervalFormula;
        string _lotSizeFormula;
        string _profitTargetFormula;
        string _midpointFormula;

        /// <summary>
        ///     Upon instantiation, performs basic tasks
        /// </summary>
        /// <param name="a">Unused to differentiate between children constructors</param>
        private BookStackerForm(bool a)
        {
            InitializeComponent();
            FrameworkInternals.AllowFocusChange(this);

            // This captures the designer's placeholder colour before any code changes it. Black
            // text then means a real name, and this colour means the placeholder.
            _emptyNameColor = txtName.ForeColor;

            // OrderType.None and any value ordered below it are left out. Index 0 selects the
            // first remaining type.
            cmbType.DataSource = Enum.GetValues(typeof(OrderType)).Cast<object>().Where(x => (OrderType)x > OrderType.None).ToArray();
            cmbType.SelectedIndex = 0;
        }

        /// <summary>
        ///     Default constructor
        /// </summary>
        public BookStackerForm() : this(false)
        {
            // A new strategy is created for this form and disposed with it unless DisposeStrategy
            // is cleared.
            Strategy = Program.StrategyManager.Create<BookStacker>();
            selectedInstrumentsControl.InstrumentList = Strategy.Instruments;
            DisposeStrategy = true;
        }
        /// <summary>
        ///     Constructor which takes an existing strategy
        /// </summary>
        /// <param name="strategy">The strategy which to use for this form</param>
        public BookStackerForm(BookStacker strategy) : this(false)
        {
            // The form edits a copy, so Cancel leaves the passed strategy untouched and Save
            // writes only into the copy. Because DisposeStrategy is set to true below, closing
            // also disposes that copy, so a caller that wants to keep the saved copy must set
            // DisposeStrategy to false before the form closes.
            Strategy = (BookStacker)strategy.Copy();
            selectedInstrumentsControl.InstrumentList = Strategy.Instruments;
            // These run after Strategy is set so that each formula is parsed with the copy's
            // GKParser rather than GKParser.Empty.
            IntervalFormula = strategy.IntervalFormula;
            LotSizeFormula = strategy.LotSizeFormula;
            ProfitTargetFormula = strategy.ProfitTargetFormula;
            MidpointFormula = strategy.MidpointFormula;
            tcBookStacker.SelectedTab = tpOrders;
            cmbType.SelectedItem = strategy.OrderType;
            // NumericUpDown throws ArgumentOutOfRangeException when the value is outside its
            // range, so a stored OrderCount below 0 or above the designer maximum of 100000 fails
            // here.
            nudOrderQty.Value = Strategy.OrderCount;

            // A Sides value other than these three leaves both boxes at their designer default of
            // checked.
            if (strategy.Sides == Side.Both)
            {
                chkEnableBids.Checked = true;
                chkEnableOffers.Checked = true;
            }
            else if (strategy.Sides == Side.Bid)
            {
                chkEnableBids.Checked = true;
                chkEnableOffers.Checked = false;
            }
            else if (strategy.Sides == Side.Offer)
            {
                chkEnableBids.Checked = false;
                chkEnableOffers.Checked = true;
            }

            chkFreeze.Checked = Strategy.Freeze;
            chkOffsetOnce.Checked = Strategy.OffsetOnce;
            chkDoNotInit.Checked = strategy.NoInit;
            OriginalStrategy = strategy;
            txtName.Text = strategy.Name;
            // Black marks the name as real text, so entering the box does not clear it.
            txtName.ForeColor = Color.Black;

            // Set account data to strategy's
            var primary = Strategy.Instruments.Primary;
            // The account list takes its provider from the primary. With no primary, no default
            // account is selected.
            if (primary != null)
            {
                cmbAccount.AccountProvider = primary.AccountProvider;
                cmbAccount.SelectedAccount = strategy.DefaultAccount;
            }

            DisposeStrategy = true;
        }

        /// <summary>
        ///     Handles updating the parameter values when the instruments are changed
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void instruments_ListChanged(object sender, EventArgs e)
        {
            // The parameters may be on another thread, so update them on the UI thread
            if (InvokeRequired)
            {
                // BeginInvoke queues the update on the UI thread and returns at once, so values
                // are refreshed asynchronously.
                BeginInvoke(new Action<object, EventArgs>(instruments_ListChanged), sender, e);
                return;
            }

            // Update the text box values of all paramater fields.
            if (IntervalFunction != null)
                txtInterval.Text = IntervalFunction().ToString();
            if (LotSizeFunction != null)
                txtLotSize.Text = LotSizeFunction().ToString();
            if (ProfitTargetFunction != null)
                txtProfitTarget.Text = ProfitTargetFunction().ToString();
            if (MidpointFunction != null)
            {
                var primary = Strategy.Instruments.Primary;
                // The midpoint is shown as a price of the primary instrument. Without a primary,
                // the empty price is shown.
                var price = primary?.GetPrice(PriceDecimal.Custom(MidpointFunction()));

                txtMidpoint.Text = price?.ToString() ?? Price.Empty.ToString();
            }
        }

        /// <summary>
        ///     Saves this strategy with the current dialog settings and then closes the form
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void btnSave_Click(object sender, EventArgs e)
        {
            // ValidationConstraints.None runs Validating on every child, hidden or disabled ones
            // included. Any handler that sets Cancel makes this return false, and the strategy is
            // left unchanged.
            if (!ValidateChildren(ValidationConstraints.None))
                return;

            // Update existing values.
            Strategy.IntervalFormula = _intervalFormula;
            Strategy.LotSizeFormula = _lotSizeFormula;
            Strategy.ProfitTargetFormula = _profitTargetFormula;
            Strategy.MidpointFormula = _midpointFormula;
            Strategy.OrderType = (OrderType)cmbType.SelectedItem;
            Strategy.DefaultAccount = cmbAccount.SelectedAccount;
            // Validation limits the value to 1 to 1000, so the cast cannot lose range.
            Strategy.OrderCount = (int)nudOrderQty.Value;

            if (chkEnableBids.Checked)
                Strategy.Sides = chkEnableOffers.Checked ? Side.Both : Side.Bid;
            else if (chkEnableOffers.Checked)
                Strategy.Sides = Side.Offer;
            else
                throw new InvalidOperationException();

            Strategy.Freeze = chkFreeze.Checked;
            Strategy.OffsetOnce = chkOffsetOnce.Checked;
            Strategy.NoInit = chkDoNotInit.Checked;
            Strategy.Name = txtName.Text;
            Close();
        }

        /// <summary>
        ///     Cancels this dialog, aborting any changes and closing the window
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        ///     Shows form to set interval parameter
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void btnInterval_Click(object sender, EventArgs e)
        {
            Disable();

            // The editor is added as a child control at PopUpLocation rather than shown as a
            // window. Inputs are disabled first, and Accepted or Canceled turns them back on.
            var form = new FormulaEntry(FormulaEditType.Interval, IntervalFormula, Strategy.GKParser, 0d);
            form.Location = PopUpLocation;
            Controls.Add(form);
            form.BringToFront();
            form.Accepted += form_Accepted;
            form.Canceled += form_Canceled;
        }

        /// <summary>
        ///     Shows form to set lot size parameter
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void btnLotSize_Click(object sender, EventArgs e)
        {
            Disable();

            var form = new FormulaEntry(FormulaEditType.LotSize, LotSizeFormula, GKParser, 0d);
            form.Location = PopUpLocation;
            Controls.Add(form);
            form.BringToFront();
            form.Accepted += form_Accepted;
            form.Canceled += form_Canceled;
        }

        /// <summary>
        ///     Shows form to set profit target parameter
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void btnProfitTarget_Click(object sender, EventArgs e)
        {
            Disable();

            var form = new FormulaEntry(FormulaEditType.ProfitTarget, ProfitTargetFormula, GKParser, 0d);
            form.Location = PopUpLocation;
            Controls.Add(form);
            form.BringToFront();
            form.Accepted += form_Accepted;
            form.Canceled += form_Canceled;
        }

        /// <summary>
        ///     Shows form to set midpoint parameter
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void btnMidpoint_Click(object sender, EventArgs e)
        {
            Disable();

            var form = new FormulaEntry(FormulaEditType.Midpoint, MidpointFormula, GKParser, 0d);
            form.Location = PopUpLocation;
            Controls.Add(form);
            form.BringToFront();
            form.Accepted += form_Accepted;
            form.Canceled += form_Canceled;
        }

        /// <summary>
        ///     Callback for form accepted events
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="args">Contains data for this event</param>
        private void form_Accepted(object sender, EventArgs args)
        {
            // Handlers are attached only to FormulaEntry instances, so the cast is expected to
            // succeed.
            var frm = sender as FormulaEntry;

            // Controls are re-enabled before the formula is applied, so they stay enabled even if
            // parsing the new formula throws.
            Enable();

            switch (frm.Type)
            {
                case FormulaEditType.Interval:
                    IntervalFormula = frm.Formula;
                    break;
                case FormulaEditType.LotSize:
                    LotSizeFormula = frm.Formula;
                    break;
                case FormulaEditType.ProfitTarget:
                    ProfitTargetFormula = frm.Formula;
                    break;
                case FormulaEditType.Midpoint:
                    MidpointFormula = frm.Formula;
                    break;
            }

            // Revalidating clears the red highlight on the Set button whose formula was just
            // supplied.
            ValidateChildren(ValidationConstraints.None);
        }
        /// <summary>
        ///     Handles closing the child form
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="args">Contains data for this event</param>
        private void form_Canceled(object sender, EventArgs args)
        {
            Enable();
        }

        /// <summary>
        ///     Adds controls to give the Offset Once indicator more immediate 
        ///     meaning to the user
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void chkOffsetOnce_CheckedChanged(object sender, EventArgs e)
        {
            // Do Not Re-Initiate is visible only with Offset Once. Its checked state is still
            // saved while it is hidden.
            if (chkOffsetOnce.Checked)
            {
                chkDoNotInit.Visible = true;
            } else
            {
                chkDoNotInit.Visible = false;
            }
        }

        /// <summary>
        ///     Bookstacker Interval strategy control validation logic, calls the 
        ///     validation functions bound to the Interval parameter change event
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void btnInterval_Validating(object sender, CancelEventArgs e)
        {
            // A formula stays null until its setter first runs, so a new strategy cannot be saved
            // until all four formulas have been set.
            e.Cancel = IntervalFormula == null;

            if (e.Cancel)
            {
                btnInterval.BackColor = Color.Red;
                btnInterval.ForeColor = Color.White;
            }
            else
            {
                btnInterval.BackColor = Color.Transparent;
                btnInterval.ForeColor = Color.Black;
            }
        }


        /// <summary>
        ///     Bookstacker Lot Size strategy control validation logic, calls 
        ///     the validation functions bound to the Lot Size parameter change event
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void btnLotSize_Validating(object sender, CancelEventArgs e)
        {
            e.Cancel = LotSizeFormula == null;

            if (e.Cancel)
            {
                btnLotSize.BackColor = Color.Red;
                btnLotSize.ForeColor = Color.White;
            }
            else
            {
                btnLotSize.BackColor = Color.Transparent;
                btnLotSize.ForeColor = Color.Black;
            }
        }

        /// <summary>
        ///     Bookstacker Profit Target strategy control validation logic, calls the 
        ///     validation functions bound to the Profit Target parameter change event
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>

        private void btnProfitTarget_Validating(object sender, CancelEventArgs e)
        {
            e.Cancel = ProfitTargetFormula == null;

            if (e.Cancel)
            {
                btnProfitTarget.BackColor = Color.Red;
                btnProfitTarget.ForeColor = Color.White;
            }
            else
            {
                btnProfitTarget.BackColor = Color.Transparent;
                btnProfitTarget.ForeColor = Color.Black;
            }
        }

        /// <summary>
        ///     Bookstacker Midpoint strategy control validation logic, calls the 
        ///     validation functions bound to the midpoint parameter change event
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void btnMidpoint_Validating(object sender, CancelEventArgs e)
        {
            e.Cancel = MidpointFormula == null;

            if (e.Cancel)
            {
                btnMidpoint.BackColor = Color.Red;
                btnMidpoint.ForeColor = Color.White;
            }
            else
            {
                btnMidpoint.BackColor = Color.Transparent;
                btnMidpoint.ForeColor = Color.Black;
            }
        }

        /// <summary>
        ///     Bookstacker Order Quantity data entry control validation, calls the 
        ///     validation functions bound to the Order Quantity parameter change event
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void nudOrderQty_Validating(object sender, CancelEventArgs e)
        {
            // The accepted range is 1 to 1000, tighter than the control's own maximum of 100000. A
            // value of 1500 is accepted by the control but turns it red and blocks Save, and 0
            // does the same.
            e.Cancel = nudOrderQty.Value <= 0 || nudOrderQty.Value > OrderQuantityMax;

            if (e.Cancel)
            {
                nudOrderQty.BackColor = Color.Red;
                nudOrderQty.ForeColor = Color.White;
            }
            else
            {
                nudOrderQty.BackColor = Color.White;
                nudOrderQty.ForeColor = Color.Black;
            }
        }


        /// <summary>
        ///     Bookstacker Enable Bids control validation, calls the validation 
        ///     functions bound to the Enable Bids/Enable Offers block
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void chkEnableBids_Validating(object sender, CancelEventArgs e)
        {
            // Only chkEnableBids has a Validating handler, so this one check covers both side
            // boxes and colours them together.
            e.Cancel = !chkEnableBids.Checked && !chkEnableOffers.Checked;

            if (e.Cancel)
            {
                chkEnableBids.BackColor = Color.Red;
                chkEnableOffers.BackColor = Color.Red;
                chkEnableBids.ForeColor = Color.White;
                chkEnableOffers.ForeColor = Color.White;
            }
            else
            {
                chkEnableBids.BackColor = Color.Transparent;
                chkEnableOffers.BackColor = Color.Transparent;
                chkEnableBids.ForeColor = Color.Black;
                chkEnableOffers.ForeColor = Color.Black;
            }
        }
        /// <summary>
        ///     Bookstacker Enable Bids control validation, effectively 
        ///     restores the control to a default state
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void chkEnableBids_CheckedChanged(object sender, EventArgs e)
        {
            if (chkEnableBids.Checked || chkEnableOffers.Checked)
            {
                chkEnableBids.BackColor = Color.Transparent;
                chkEnableOffers.BackColor = Color.Transparent;
                chkEnableBids.ForeColor = Color.Black;
                chkEnableOffers.ForeColor = Color.Black;
            }
            else
            {
                chkEnableBids.BackColor = Color.Red;
                chkEnableOffers.BackColor = Color.Red;
                chkEnableBids.ForeColor = Color.White;
                chkEnableOffers.ForeColor = Color.White;
            }
        }

        /// <summary>
        ///     Bookstacker Enable Offers control validation, effectively 
        ///     restores the control to a default state
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void chkEnableOffers_CheckedChanged(object sender, EventArgs e)
        {
            if (chkEnableBids.Checked || chkEnableOffers.Checked)
            {
                chkEnableBids.BackColor = Color.Transparent;
                chkEnableOffers.BackColor = Color.Transparent;
                chkEnableBids.ForeColor = Color.Black;
                chkEnableOffers.ForeColor = Color.Black;
            }
            else
            {
                chkEnableBids.BackColor = Color.Red;
                chkEnableOffers.BackColor = Color.Red;
                chkEnableBids.ForeColor = Color.White;
                chkEnableOffers.ForeColor = Color.White;
            }
        }
        /// <summary>
        ///     Bookstacker Order Quantity data entry validation, highlights 
        ///     the control while the value is out of range
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void nudOrderQty_KeyUp(object sender, KeyEventArgs e)
        {
            if (nudOrderQty.Value <= 0 || nudOrderQty.Value > OrderQuantityMax)
            {
                nudOrderQty.BackColor = Color.Red;
                nudOrderQty.ForeColor = Color.White;
            }
            else
            {
                nudOrderQty.BackColor = Color.White;
                nudOrderQty.ForeColor = Color.Black;
            }
        }

        /// <summary>
        ///     Bookstacker Order Quantity control validation, highlights 
        ///     the control while the value is out of range
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void nudOrderQty_ValueChanged(object sender, EventArgs e)
        {
            if (nudOrderQty.Value <= 0 || nudOrderQty.Value > OrderQuantityMax)
            {
                nudOrderQty.BackColor = Color.Red;
                nudOrderQty.ForeColor = Color.White;
            }
            else
            {
                nudOrderQty.BackColor = Color.White;
                nudOrderQty.ForeColor = Color.Black;
            }
        }

        /// <summary>
        ///     Disables input controls extraneous to current data entry
        /// </summary>
        private void Disable()
        {
            // Only the direct children of grpBookStacker are disabled. The tabs, the name box and
            // the Save and Cancel buttons stay usable while a formula editor is open.
            foreach (Control p in grpBookStacker.Controls)
                p.Enabled = false;
        }

        /// <summary>
        ///     Enables input controls extraneous to current data entry
        /// </summary>
        private void Enable()
        {
            foreach (Control p in grpBookStacker.Controls)
                p.Enabled = true;
        }

        /// <summary>
        ///     Handles setting the primary instrument
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void btnSetPrimary_Click(object sender, EventArgs e)
        {
            // Validate an instrument is selected
            if (instrumentPicker.SelectedInstrument == null)
                return;

            // Get data
            var primary = Strategy.Instruments.Primary;
            var selected = instrumentPicker.SelectedInstrument;

            // If an reference is selected which is already the primary, ignore
            if (primary == selected)
                return;

            // If a primary exists, release it for other use
            if (primary != null)
                instrumentPicker.UnconsumeItem(primary);

            // Set new primary value and mark it as in use
            Strategy.Instruments.Primary = selected;
            // ConsumeItem takes no instrument, so it acts on the picker's current selection and
            // must run while that is still the instrument just assigned.
            instrumentPicker.ConsumeItem();
            cmbAccount.AccountProvider = selected.AccountProvider;

            // Redisplay list data
            selectedInstrumentsControl.SetPrimary(selected);
        }

        /// <summary>
        ///     Handles removing a reference
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            // Validate an instrument is selected and it is not the primary
            if (selectedInstrumentsControl.SelectedInstrument == null ||
                selectedInstrumentsControl.SelectedInstrument == Strategy.Instruments.Primary)
            {
                return;
            }

            // Remove the reference and release it for other use
            Strategy.Instruments.References.Remove(selectedInstrumentsControl.SelectedInstrument);
            // The instrument is released after it leaves the references, so it can be picked
            // again.
            instrumentPicker.UnconsumeItem(selectedInstrumentsControl.SelectedInstrument);

            // Redisplay list data
            selectedInstrumentsControl.RemoveSelected(selectedInstrumentsControl.SelectedInstrument);
        }

        /// <summary>
        ///     Handles adding a reference
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        private void btnAddReference_Click(object sender, EventArgs e)
        {
            if (instrumentPicker.SelectedInstrument == null)
                return;

            // If an reference is selected which is already a reference, ignore
            if (Strategy.Instruments.References.Contains(instrumentPicker.SelectedInstrument))
                return;

            // Verify references cannot be added without a primary selected
            if (Strategy.Instruments.Primary == null)
                return;

            // If an reference is selected which is already the primary, ignore
            if (instrumentPicker.SelectedInstrument == Strategy.Instruments.Primary)
                return;

            // Add the reference and mark it as in use
            Strategy.Instruments.References.Add(instrumentPicker.SelectedInstrument);
            instrumentPicker.ConsumeItem();

            // Redisplay list data
            selectedInstrumentsControl.AddSelected(instrumentPicker.SelectedInstrument);
        }

        /// <summary>
        ///     Handles textbox clicked functionality
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void txtName_Enter(object sender, EventArgs e)
        {
            // A colour other than black means the placeholder is showing, so it is cleared on
            // entry.
            if (txtName.ForeColor != Color.Black)
            {
                txtName.Text = "";
                txtName.ForeColor = Color.Black;
            }
        }

        /// <summary>
        ///     Handles textbox losing focus
        /// </summary>
        /// <param name="sender"><paramref name="sender"/> of this event</param>
        /// <param name="e">Contains data for this event</param>
        void txtName_Leave(object sender, EventArgs e)
        {
            // An empty name brings back the placeholder text and colour.
            if (!(txtName.Text != ""))
            {
                txtName.Text = "Enter strategy name";
                txtName.ForeColor = _emptyNameColor;
            }
        }

        /// <summary>
        ///     On form closed, dispose the strategy since it is no longer used by anyone
        /// </summary>
        /// <param name="e">Contains data for this event</param>
        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // The base call raises FormClosed first, so subscribers still see a live strategy.
            // Setting Strategy to null afterwards detaches the list handlers and resets GKParser
            // to GKParser.Empty.
            base.OnFormClosed(e);

            if (DisposeStrategy)
                _strategy.Dispose();
            // A strategy kept by the manager outlives the form, which stops listening to it.
            Strategy = null;
        }

        /// <summary>
        ///     If set to false, the form will not dispose the strategy assigned to it
        /// </summary>
        public bool DisposeStrategy { get; set; }
    }
}
