/*
 * Provides an editable row for a formula-driven order: side, type, account, maximum quantity,
 * volatility, and two formulas that the shared GKParser turns into price and quantity functions.
 * The constructor either fills in defaults or rebuilds the controls from an existing FormulaOrder,
 * and GetOrder reads them back into a new FormulaOrder. Volatility lives in three linked places:
 * the percent spinner, the track bar, and the fraction written into the parser's Volatility
 * variable. UpdateUILabels evaluates both functions against that variable to preview the price and
 * quantity. Changes to the instrument list, side, quantity or formulas all lead to UpdateUILabels,
 * and the enabled toggle gates both editing and the Validating handlers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// A user control for one order row; the instrument list events it subscribes to in the
    /// constructor are released in Dispose.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public class RegularOrderBox : UserControl
    {
        /// <summary>
        /// Both multipliers are 1.0, so one percent on the spinner maps to one track bar tick and
        /// back; for example 37.5% gives tick 37 after the int cast truncates.
        /// </summary>
        private const double VolTrackMultiplier = 1.0;
        private const double InvVolTrackMultiplier = 1.0;

        /// <summary>
        /// Source of the primary instrument, which formats previewed prices and supplies the
        /// account provider; its change events trigger a preview refresh.
        /// </summary>
        private readonly InstrumentList _instrumentList;

        private double _volatility;
        private bool _volatilityEnabled;
        private string _priceFormula;
        private string _quantityFormula;

        public GKParser GKParser { get; private set; }
        public FormulaEntry FormulaEntry { get; private set; }

        /// <summary>
        /// Stored as a fraction, so 25% is 0.25; the setter also pushes it into the parser variable
        /// the formulas read, then refreshes the previews.
        /// </summary>
        public double Volatility
        {
            get { return _volatility; }
            private set
            {
                _volatility = value;
                GKParser.Variables.Volatility.Value = value;
                UpdateUILabels();
            }
        }

        /// <summary>
        /// Only toggles the visibility of the volatility spinner, track bar and label; the
        /// Volatility value and the parser variable are left as they are.
        /// </summary>
        public bool VolatilityEnabled
        {
            get { return _volatilityEnabled; }
            set
            {
                _volatilityEnabled = value;
                if (_volatilityEnabled)
                {
                    nudVolatility.Visible = true;
                    trkVolatility.Visible = true;
                    lblVolAsk2.Visible = true;
                }
                else
                {
                    nudVolatility.Visible = false;
                    trkVolatility.Visible = false;
                    lblVolAsk2.Visible = false;
                }
            }
        }

        public Func<double> PriceFunction { get; private set; }

        /// <summary>
        /// The text is parsed on every assignment; when Parse yields null, the previews are left as
        /// they were, and btnEditPrice_Validating flags the missing function.
        /// </summary>
        public string PriceFormula
        {
            get { return _priceFormula; }
            set
            {
                _priceFormula = value;
                PriceFunction = GKParser.Parser.Parse(_priceFormula);
                if (PriceFunction == null)
                    return;
                GKParser.Variables.Volatility.Value = Volatility;
                UpdateUILabels();
            }
        }

        public Func<double> QuantityFunction { get; private set; }

        /// <summary>
        /// Same flow as PriceFormula, feeding QuantityFunction and btnEditQuantity_Validating.
        /// </summary>
        public string QuantityFormula
        {
            get { return _quantityFormula; }
            set
            {
                _quantityFormula = value;
                QuantityFunction = GKParser.Parser.Parse(_quantityFormula);
                if (QuantityFunction == null)
                    return;
                GKParser.Variables.Volatility.Value = Volatility;
                UpdateUILabels();
            }
        }

        /// <summary>
        /// Backs OrderEnabled; chkEnabled_CheckedChanged keeps it in step with chkEnabled, and
        /// every Validating handler reads it.
        /// </summary>
        private bool _enabled = true;

        /// <summary>
        /// Throws for a null instrument list or for a parser that is empty or disposed; a null
        /// order builds a blank row, and otherwise the order's values are copied into the controls.
        /// </summary>
        public RegularOrderBox(InstrumentList instrumentList, GKParser gkParser, Account primaryDefaultAccount,
            FormulaOrder order, bool volatilityEnabled)
        {
            if (instrumentList == null)
                throw new ArgumentNullException("instrumentList");

            if (gkParser.IsEmpty || gkParser.IsDisposed)
                throw new ArgumentException("gkParser is empty or disposed", "gkParser");

            InitializeComponent();
            FrameworkInternals.AllowFocusChange(this);

            _instrumentList = instrumentList;

            cmbAccount.AccountProvider = _instrumentList.Primary
                ?.AccountProvider;
            // Only Limit and Market are offered; GetOrder casts the selected item back to
            // OrderType.
            cmbType.DataSource = new[]
            {
                OrderType.Limit,
                OrderType.Market
            };

            FormulaEntry = null;

            _instrumentList.PrimaryChanged += instrumentList_Changed;
            _instrumentList.References.CollectionChanged += instrumentList_Changed;


            // GKParser must be assigned before any formula or Volatility assignment below, because
            // those setters and the spinner's ValueChanged handler write to its variables.
            GKParser = gkParser;
            VolatilityEnabled = volatilityEnabled;

            // default constructor
            if (order == null)
            {
                cmbAccount.SelectedAccount = primaryDefaultAccount;
                cmbType.SelectedIndex = 0;
            }
            // reconstructor
            else
            {
                if (order.Side == Side.Buy)
                    rbtnBuy.Checked = true;
                if (order.Side == Side.Sell)
                    rbtnSell.Checked = true;

                // IndexOf returns -1 for a type not in the list, which clears the selection.
                cmbType.SelectedIndex = cmbType.Items.IndexOf(order.Type);

                if (order.PriceFormula != null)
                    PriceFormula = order.PriceFormula;
                if (order.QuantityFormula != null)
                    QuantityFormula = order.QuantityFormula;

                cmbAccount.SelectedAccount = order.Account;
                nudMaxQuantity.Value = order.MaxQuantity;
                // The spinner holds a percent, so an order volatility of 0.25 becomes 25. Setting
                // it fires nudVolatility_ValueChanged, which also moves the track bar. A value
                // above the spinner's maximum of 10000 makes NumericUpDown throw.
                nudVolatility.Value = (decimal)order.Volatility * 100;
                Volatility = order.Volatility;
                // Assigning chkEnabled raises CheckedChanged only when the value differs from its
                // designer default of checked, so a disabled order disables the row's controls
                // here.
                _enabled = order.Enabled;
                chkEnabled.Checked = _enabled;
                chkDoNotCross.Checked = order.DoNotCross;
                chkShow.Checked = order.Show;
                VolatilityEnabled = order.UsesVolatility;

                GKParser.Variables.Volatility.Value = order.Volatility;

                UpdateUILabels();
            }
        }

        /// <summary>
        /// Detaches from the instrument list so its events no longer reach this control after
        /// disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                components?.Dispose();
                if (_instrumentList != null)
                {
                    _instrumentList.PrimaryChanged -= instrumentList_Changed;
                    _instrumentList.References.CollectionChanged -= instrumentList_Changed;
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Can be raised from any thread. It returns while no window handle exists, since
        /// BeginInvoke needs one, and otherwise re-posts itself to the UI thread. Nothing is
        /// refreshed while there is no primary instrument.
        /// </summary>
        private void instrumentList_Changed(object sender, EventArgs e)
        {
            if (!IsHandleCreated)
                return;
            if (InvokeRequired)
            {
                BeginInvoke(new Action<object, EventArgs>(instrumentList_Changed), sender, e);
                return;
            }
            if (_instrumentList.Primary == null)
                return;
            GKParser.Variables.Volatility.Value = Volatility;
            UpdateUILabels();
        }

        /// <summary>
        /// Returns null when the selected account is not valid. Side stays Blank if neither radio
        /// button is checked. The formulas are passed as strings together with the parser, not as
        /// the parsed functions.
        /// </summary>
        public FormulaOrder GetOrder()
        {
            Side side = Side.Blank;
            if (rbtnBuy.Checked)
                side = Side.Buy;
            if (rbtnSell.Checked)
                side = Side.Sell;

            Account account = cmbAccount.SelectedAccount;
            if (!account.IsValid)
                return null;

            return new FormulaOrder(_priceFormula, _quantityFormula, side, (OrderType)cmbType.SelectedItem,
                account, (uint)nudMaxQuantity.Value, Volatility, _enabled, GKParser,
                chkDoNotCross.Checked, chkShow.Checked)
            { UsesVolatility = VolatilityEnabled };
        }

        /// <summary>
        /// Disables every editing control and hides Remove, leaving the row for display only;
        /// chkEnabled is disabled too, so the enabled state can no longer change.
        /// </summary>
        public void SetReadOnly()
        {
            Control[] items1 =
            {
                cmbAccount, cmbType, rbtnBuy, rbtnSell, chkShow, chkDoNotCross,
                nudVolatility, nudMaxQuantity,
                btnEditQuantity, btnEditPrice, trkVolatility, chkEnabled
            };
            Control[] items2 =
            {
                btnRemove
            };

            foreach (var item in items1)
                item.Enabled = false;

            foreach (var item in items2)
                item.Visible = false;
        }

        /// <summary>
        /// Only the newly checked button recolors the side panel; both handlers fire on a switch.
        /// Clearing the red validation backgrounds here matches the passing branch of
        /// pnlSide_Validating.
        /// </summary>
        private void rbtnBuy_CheckedChanged(object sender, EventArgs e)
        {
            if (rbtnBuy.Checked)
                pnlSide.BackColor = Color.SteelBlue;
            rbtnBuy.BackColor = Color.Transparent;
            rbtnSell.BackColor = Color.Transparent;
            UpdateUILabels();
        }

        private void rbtnSell_CheckedChanged(object sender, EventArgs e)
        {
            if (rbtnSell.Checked)
                pnlSide.BackColor = Color.IndianRed;
            rbtnBuy.BackColor = Color.Transparent;
            rbtnSell.BackColor = Color.Transparent;
            UpdateUILabels();
        }

        /// <summary>
        /// RemoveClicked is raised first so listeners can detach the row; Dispose is posted with
        /// BeginInvoke so it runs after this click handler has returned.
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            OnRemoveClicked(EventArgs.Empty);
            BeginInvoke(new Action(Dispose));
        }

        public event EventHandler RemoveClicked;

        private void OnRemoveClicked(EventArgs e)
        {
            RemoveClicked?.Invoke(this, e);
        }

        /// <summary>
        /// Unchecking Enabled first disables the row's existing controls. The FormulaEntry is added
        /// afterwards, so it stays usable until Accepted or Canceled re-enables the order.
        /// </summary>
        private void btnEditQuantity_Click(object sender, EventArgs e)
        {
            chkEnabled.Checked = false;
            FormulaEntry = new FormulaEntry(FormulaEditType.Quantity, QuantityFormula, GKParser, Volatility);
            Controls.Add(FormulaEntry);
            FormulaEntry.BringToFront();
            FormulaEntry.Accepted += FormulaEntry_Accepted;
            FormulaEntry.Canceled += FormulaEntry_Canceled;
        }

        private void btnEditPrice_Click(object sender, EventArgs e)
        {
            chkEnabled.Checked = false;
            FormulaEntry = new FormulaEntry(FormulaEditType.Price, PriceFormula, GKParser, Volatility);
            Controls.Add(FormulaEntry);
            FormulaEntry.BringToFront();
            FormulaEntry.Accepted += FormulaEntry_Accepted;
            FormulaEntry.Canceled += FormulaEntry_Canceled;
        }

        /// <summary>
        /// Re-enabling through OrderEnabled runs chkEnabled_CheckedChanged. The accepted text is
        /// then parsed by the matching formula setter, and ValidateChildren repaints the red
        /// markers.
        /// </summary>
        private void FormulaEntry_Accepted(object sender, EventArgs args)
        {
            var type = sender as FormulaEntry;
            OrderEnabled = true;
            if (type.Type == FormulaEditType.Price)
                PriceFormula = type.Formula;
            else
                QuantityFormula = type.Formula;
            ValidateChildren(ValidationConstraints.None);
            FormulaEntry = null;
        }

        private void FormulaEntry_Canceled(object sender, EventArgs args)
        {
            OrderEnabled = true;
            FormulaEntry = null;
        }

        /// <summary>
        /// Every child except Remove and the toggle itself follows the enabled state, so Remove
        /// still works on a disabled row. ValidateChildren then re-runs the Validating handlers,
        /// all of which pass while the order is disabled.
        /// </summary>
        private void chkEnabled_CheckedChanged(object sender, EventArgs e)
        {
            if (chkEnabled.Checked)
            {
                _enabled = true;
                BackColor = Color.Gainsboro;
                if (rbtnBuy.Checked)
                    pnlSide.BackColor = Color.SteelBlue;
                if (rbtnSell.Checked)
                    pnlSide.BackColor = Color.IndianRed;
                trkVolatility.BackColor = Color.Gainsboro;
                chkEnabled.Text = "Enabled";
            }
            else
            {
                _enabled = false;
                BackColor = Color.White;
                pnlSide.BackColor = Color.DimGray;
                trkVolatility.BackColor = Color.White;
                chkEnabled.Text = "Disabled";
            }

            var items = Controls.OfType<Control>()
                        .Except(new Control[] { btnRemove, chkEnabled });

            foreach (var item in items)
                item.Enabled = _enabled;

            ValidateChildren(ValidationConstraints.None);
        }

        public bool OrderEnabled
        {
            get { return _enabled; }
            set { chkEnabled.Checked = value; }
        }

        /// <summary>
        /// Selecting the text of a zero value lets typed digits replace the 0 instead of being
        /// appended to it.
        /// </summary>
        private void nud_Click(object sender, EventArgs e)
        {
            var nud = (NumericUpDown)sender;
            if (nud.Value != 0)
                return;
            nud.Select(0, nud.Text.Length);
        }

        /// <summary>
        /// Cancels only for an enabled order with no side chosen, and marks both radio buttons red.
        /// </summary>
        private void pnlSide_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = !(rbtnBuy.Checked || rbtnSell.Checked) && _enabled;
            if (e.Cancel)
            {
                rbtnBuy.BackColor = Color.Red;
                rbtnSell.BackColor = Color.Red;
            }
            else
            {
                rbtnBuy.BackColor = Color.Transparent;
                rbtnSell.BackColor = Color.Transparent;
            }
        }

        private void btnEditQuantity_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = (QuantityFunction == null) && _enabled;
            if (e.Cancel)
            {
                btnEditQuantity.BackColor = Color.Red;
                btnEditQuantity.ForeColor = Color.White;
            }
            else
            {
                btnEditQuantity.BackColor = Color.Transparent;
                btnEditQuantity.ForeColor = Color.Black;
            }
        }

        private void btnEditPrice_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = (PriceFunction == null) && _enabled;
            if (e.Cancel)
            {
                btnEditPrice.BackColor = Color.Red;
                btnEditPrice.ForeColor = Color.White;
            }
            else
            {
                btnEditPrice.BackColor = Color.Transparent;
                btnEditPrice.ForeColor = Color.Black;
            }
        }

        /// <summary>
        /// Fails for a zero maximum on an enabled order. KeyUp and ValueChanged below repaint the
        /// same colors as the user edits, whatever the enabled state.
        /// </summary>
        private void nudMaxQuantity_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = (nudMaxQuantity.Value <= 0) && _enabled;
            if (e.Cancel)
            {
                nudMaxQuantity.BackColor = Color.Red;
                nudMaxQuantity.ForeColor = Color.White;
            }
            else
            {
                nudMaxQuantity.BackColor = Color.White;
                nudMaxQuantity.ForeColor = Color.Black;
            }
        }

        private void nudMaxQuantity_KeyUp(object sender, KeyEventArgs e)
        {
            if (nudMaxQuantity.Value <= 0)
            {
                nudMaxQuantity.BackColor = Color.Red;
                nudMaxQuantity.ForeColor = Color.White;
            }
            else
            {
                nudMaxQuantity.BackColor = Color.White;
                nudMaxQuantity.ForeColor = Color.Black;
            }
            UpdateUILabels();
        }

        private void nudMaxQuantity_ValueChanged(object sender, EventArgs e)
        {
            if (nudMaxQuantity.Value <= 0)
            {
                nudMaxQuantity.BackColor = Color.Red;
                nudMaxQuantity.ForeColor = Color.White;
            }
            else
            {
                nudMaxQuantity.BackColor = Color.White;
                nudMaxQuantity.ForeColor = Color.Black;
            }
            UpdateUILabels();
        }

        /// <summary>
        /// Converts the spinner percent to a fraction and a track tick; for example 150 gives
        /// Volatility 1.5 and tick 100 after clamping to the bar's 0 to 100 range.
        /// </summary>
        private void nudVolatility_ValueChanged(object sender, EventArgs e)
        {
            Volatility = ((double)nudVolatility.Value) * (1.0 / 100.0);
            var doubleTrkVal = ((double)nudVolatility.Value) * VolTrackMultiplier;
            var intTrkVal = (int)doubleTrkVal;
            trkVolatility.Value = Math.Max(Math.Min(intTrkVal, trkVolatility.Maximum), trkVolatility.Minimum);
        }

        /// <summary>
        /// Tick 40 sets the spinner to 40, whose ValueChanged handler already sets Volatility to
        /// 0.40 when the value changes; the direct assignment gives the same value.
        /// </summary>
        private void trkVolatility_Scroll(object sender, EventArgs e)
        {
            nudVolatility.Value = (decimal)(trkVolatility.Value * InvVolTrackMultiplier);
            Volatility = (trkVolatility.Value * 0.01);
        }

        #region Write to UI

        /// <summary>
        /// Refreshes both preview labels, and a row with no side checked is previewed as Sell. The
        /// Volatility variable is written before each invoke because the parsed functions read it
        /// when called.
        /// </summary>
        public void UpdateUILabels()
        {
            var side = rbtnBuy.Checked ? Side.Buy : Side.Sell;

            if (PriceFunction != null)
            {
                GKParser.Variables.Volatility.Value = Volatility;
                var priceFunction = PriceFunction.Invoke();
                // A finite result is formatted through the primary instrument's GetPrice for the
                // side; NaN, infinity, or a missing primary instrument shows the raw number
                // instead.
                if (priceFunction.IsFinite() && _instrumentList.Primary != null)
                {
                    var thr = _instrumentList.Primary.GetPrice(PriceDecimal.Custom(priceFunction), side).String;
                    lblTheoPrice.Text = thr;
                }
                else
                    lblTheoPrice.Text = priceFunction.ToString(CultureInfo.InvariantCulture);
            }
            else
                lblTheoPrice.Text = "Result";

            if (QuantityFunction != null)
            {
                GKParser.Variables.Volatility.Value = Volatility;
                // Quantity is floored and then capped at Max Qty: 12.7 with a maximum of 10 shows
                // 10, and 7.9 shows 7.
                var qtyFunction = Math.Floor(QuantityFunction.Invoke());
                if (qtyFunction > (double)nudMaxQuantity.Value)
                    qtyFunction = (double)nudMaxQuantity.Value;
                lblTheoQuantity.Text = qtyFunction.ToString(CultureInfo.InvariantCulture);
            }
            else
                lblTheoQuantity.Text = "Result";
        }

        #endregion

        private void nudVolatility_KeyUp(object sender, KeyEventArgs e)
        {
        }

        private void cmbAccount_SelectedValueChanged(object sender, EventArgs e)
        {
            cmbAccount.BackColor = Color.White;
        }

        /// <summary>
        /// Don't Cross is cleared whenever Show is turned off; checking Show again leaves it
        /// cleared.
        /// </summary>
        private void chkShow_CheckedChanged(object sender, EventArgs e)
        {
            if (!chkShow.Checked)
                chkDoNotCross.Checked = false;
        }

        /// <summary>
        /// Re-parses the stored formula texts without refreshing the previews; an empty formula
        /// keeps its current function.
        /// </summary>
        public void InvalidateFormulas()
        {
            if (!string.IsNullOrEmpty(PriceFormula))
                PriceFunction = GKParser.Parser.Parse(PriceFormula);
            if (!string.IsNullOrEmpty(QuantityFormula))
                QuantityFunction = GKParser.Parser.Parse(QuantityFormula);
        }

        #region Component Designer generated code

        private System.ComponentModel.IContainer components;
        private Panel pnlSide;
        private RadioButton rbtnSell;
        private RadioButton rbtnBuy;
        private ComboBox cmbType;
        private TrackBar trkVolatility;
        private Button btnEditPrice;
        private Button btnEditQuantity;
        private Label lblTheoQuantity;
        private Label lblTheoPrice;
        private Label lblMaxQtyAsk2;
        private Label lblVolAsk2;
        private Label lblAccount;
        private AccountList cmbAccount;
        private Button btnRemove;
        private CheckBox chkShow;
        private CheckBox chkDoNotCross;
        private CheckBox chkEnabled;
        private NumericUpDown nudMaxQuantity;
        private NumericUpDown nudVolatility;

        /// <summary>
        /// Sets up the designer layout. The volatility spinner allows 0 to 10000 percent with three
        /// decimals in steps of 0.25, the track bar allows 0 to 100, and Max Qty allows 0 to 9999.
        /// AutoValidate.EnableAllowFocusChange lets focus leave a control even when its Validating
        /// handler cancels.
        /// </summary>
        private void InitializeComponent()
        {
            nudMaxQuantity = new NumericUpDown();
            nudVolatility = new NumericUpDown();
            trkVolatility = new TrackBar();
            btnEditPrice = new Button();
            btnEditQuantity = new Button();
            lblTheoQuantity = new Label();
            lblTheoPrice = new Label();
            lblMaxQtyAsk2 = new Label();
            lblVolAsk2 = new Label();
            pnlSide = new Panel();
            rbtnSell = new RadioButton();
            rbtnBuy = new RadioButton();
            cmbType = new ComboBox();
            lblAccount = new Label();
            cmbAccount = new AccountList();
            btnRemove = new Button();
            chkShow = new CheckBox();
            chkDoNotCross = new CheckBox();
            chkEnabled = new CheckBox();
            var lblType = new Label();
            var panel2 = new Panel();
            panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)nudMaxQuantity).BeginInit();
            ((System.ComponentModel.ISupportInitialize)nudVolatility).BeginInit();
            ((System.ComponentModel.ISupportInitialize)trkVolatility).BeginInit();
            pnlSide.SuspendLayout();
            SuspendLayout();
            // 
            // lblType
            // 
            lblType.AutoSize = true;
            lblType.Location = new Point(86, 6);
            lblType.Name = "lblType";
            lblType.Size = new Size(31, 13);
            lblType.TabIndex = 10;
            lblType.Text = "Type";
            // 
            // panel2
            // 
            panel2.BackColor = Color.Transparent;
            panel2.BorderStyle = BorderStyle.FixedSingle;
            panel2.Controls.Add(nudMaxQuantity);
            panel2.Controls.Add(nudVolatility);
            panel2.Controls.Add(trkVolatility);
            panel2.Controls.Add(btnEditPrice);
            panel2.Controls.Add(btnEditQuantity);
            panel2.Controls.Add(lblTheoQuantity);
            panel2.Controls.Add(lblTheoPrice);
            panel2.Controls.Add(lblMaxQtyAsk2);
            panel2.Controls.Add(lblVolAsk2);
            panel2.Location = new Point(87, 30);
            panel2.Name = "panel2";
            panel2.Size = new Size(365, 70);
            panel2.TabIndex = 6;
            // 
            // nudMaxQuantity
            // 
            nudMaxQuantity.Location = new Point(170, 12);
            nudMaxQuantity.Maximum = new decimal(new int[] { 9999, 0, 0, 0 });
            nudMaxQuantity.Name = "nudMaxQuantity";
            nudMaxQuantity.Size = new Size(45, 20);
            nudMaxQuantity.TabIndex = 1;
            nudMaxQuantity.ValueChanged += nudMaxQuantity_ValueChanged;
            nudMaxQuantity.Click += nud_Click;
            nudMaxQuantity.KeyUp += nudMaxQuantity_KeyUp;
            nudMaxQuantity.Validating += nudMaxQuantity_Validating;
            // 
            // nudVolatility
            // 
            nudVolatility.DecimalPlaces = 3;
            nudVolatility.Increment = new decimal(new int[] { 25, 0, 0, 131072 });
            nudVolatility.Location = new Point(62, 12);
            nudVolatility.Maximum = new decimal(new int[] { 10000, 0, 0, 0 });
            nudVolatility.Name = "nudVolatility";
            nudVolatility.Size = new Size(57, 20);
            nudVolatility.TabIndex = 0;
            nudVolatility.ValueChanged += nudVolatility_ValueChanged;
            nudVolatility.Click += nud_Click;
            nudVolatility.KeyUp += nudVolatility_KeyUp;
            // 
            // trkVolatility
            // 
            trkVolatility.AutoSize = false;
            trkVolatility.BackColor = Color.Gainsboro;
            trkVolatility.Location = new Point(6, 40);
            trkVolatility.Margin = new Padding(0);
            trkVolatility.Maximum = 100;
            trkVolatility.Name = "trkVolatility";
            trkVolatility.RightToLeft = RightToLeft.No;
            trkVolatility.Size = new Size(209, 20);
            trkVolatility.TabIndex = 20009;
            trkVolatility.TabStop = false;
            trkVolatility.TickFrequency = 5;
            trkVolatility.Scroll += trkVolatility_Scroll;
            // 
            // btnEditPrice
            // 
            btnEditPrice.ForeColor = Color.Black;
            btnEditPrice.Location = new Point(218, 37);
            btnEditPrice.Name = "btnEditPrice";
            btnEditPrice.Size = new Size(77, 21);
            btnEditPrice.TabIndex = 3;
            btnEditPrice.Text = "Edit Price";
            btnEditPrice.UseVisualStyleBackColor = true;
            btnEditPrice.Click += btnEditPrice_Click;
            btnEditPrice.Validating += btnEditPrice_Validating;
            // 
            // btnEditQuantity
            // 
            btnEditQuantity.ForeColor = Color.Black;
            btnEditQuantity.Location = new Point(218, 11);
            btnEditQuantity.Name = "btnEditQuantity";
            btnEditQuantity.Size = new Size(77, 21);
            btnEditQuantity.TabIndex = 2;
            btnEditQuantity.Text = "Edit Qty";
            btnEditQuantity.UseVisualStyleBackColor = true;
            btnEditQuantity.Click += btnEditQuantity_Click;
            btnEditQuantity.Validating += btnEditQuantity_Validating;
            // 
            // lblTheoQuantity
            // 
            lblTheoQuantity.AutoEllipsis = true;
            lblTheoQuantity.ForeColor = Color.Black;
            lblTheoQuantity.Location = new Point(301, 13);
            lblTheoQuantity.Name = "lblTheoQuantity";
            lblTheoQuantity.Size = new Size(52, 13);
            lblTheoQuantity.TabIndex = 20007;
            lblTheoQuantity.Text = "Result";
            // 
            // lblTheoPrice
            // 
            lblTheoPrice.AutoEllipsis = true;
            lblTheoPrice.ForeColor = Color.Black;
            lblTheoPrice.Location = new Point(301, 41);
            lblTheoPrice.Name = "lblTheoPrice";
            lblTheoPrice.Size = new Size(52, 13);
            lblTheoPrice.TabIndex = 20008;
            lblTheoPrice.Text = "Result";
            // 
            // lblMaxQtyAsk2
            // 
            lblMaxQtyAsk2.AutoSize = true;
            lblMaxQtyAsk2.ForeColor = Color.Black;
            lblMaxQtyAsk2.Location = new Point(125, 15);
            lblMaxQtyAsk2.Name = "lblMaxQtyAsk2";
            lblMaxQtyAsk2.Size = new Size(46, 13);
            lblMaxQtyAsk2.TabIndex = 20006;
            lblMaxQtyAsk2.Text = "Max Qty";
            // 
            // lblVolAsk2
            // 
            lblVolAsk2.AutoSize = true;
            lblVolAsk2.ForeColor = Color.Black;
            lblVolAsk2.Location = new Point(3, 15);
            lblVolAsk2.Name = "lblVolAsk2";
            lblVolAsk2.Size = new Size(56, 13);
            lblVolAsk2.TabIndex = 20005;
            lblVolAsk2.Text = "Volatility %";
            // 
            // pnlSide
            // 
            pnlSide.BackColor = Color.DimGray;
            pnlSide.BorderStyle = BorderStyle.FixedSingle;
            pnlSide.Controls.Add(rbtnSell);
            pnlSide.Controls.Add(rbtnBuy);
            pnlSide.ForeColor = Color.White;
            pnlSide.Location = new Point(3, 3);
            pnlSide.Name = "pnlSide";
            pnlSide.Size = new Size(53, 51);
            pnlSide.TabIndex = 0;
            pnlSide.Validating += pnlSide_Validating;
            // 
            // rbtnSell
            // 
            rbtnSell.AutoSize = true;
            rbtnSell.Location = new Point(7, 3);
            rbtnSell.Name = "rbtnSell";
            rbtnSell.Size = new Size(42, 17);
            rbtnSell.TabIndex = 0;
            rbtnSell.Text = "Sell";
            rbtnSell.UseVisualStyleBackColor = true;
            rbtnSell.CheckedChanged += rbtnSell_CheckedChanged;
            // 
            // rbtnBuy
            // 
            rbtnBuy.AutoSize = true;
            rbtnBuy.Location = new Point(7, 26);
            rbtnBuy.Name = "rbtnBuy";
            rbtnBuy.Size = new Size(43, 17);
            rbtnBuy.TabIndex = 1;
            rbtnBuy.Text = "Buy";
            rbtnBuy.UseVisualStyleBackColor = true;
            rbtnBuy.CheckedChanged += rbtnBuy_CheckedChanged;
            // 
            // cmbType
            // 
            cmbType.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbType.FormattingEnabled = true;
            cmbType.Items.AddRange(new object[] { "Limit", "Stop", "Stop-Limit", "Market-Limit", "Market" });
            cmbType.Location = new Point(123, 3);
            cmbType.Name = "cmbType";
            cmbType.Size = new Size(83, 21);
            cmbType.TabIndex = 1;
            // 
            // lblAccount
            // 
            lblAccount.AutoSize = true;
            lblAccount.Location = new Point(212, 6);
            lblAccount.Name = "lblAccount";
            lblAccount.Size = new Size(47, 13);
            lblAccount.TabIndex = 7;
            lblAccount.Text = "Account";
            // 
            // cmbAccount
            // 
            cmbAccount.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbAccount.Location = new Point(265, 3);
            cmbAccount.Name = "cmbAccount";
            cmbAccount.Size = new Size(102, 21);
            cmbAccount.Sorted = true;
            cmbAccount.TabIndex = 2;
            cmbAccount.SelectedValueChanged += cmbAccount_SelectedValueChanged;
            // 
            // btnRemove
            // 
            btnRemove.Location = new Point(383, 3);
            btnRemove.Name = "btnRemove";
            btnRemove.Size = new Size(71, 21);
            btnRemove.TabIndex = 3;
            btnRemove.Text = "Remove";
            btnRemove.UseVisualStyleBackColor = true;
            btnRemove.Click += btnRemove_Click;
            // 
            // chkShow
            // 
            chkShow.AutoSize = true;
            chkShow.Checked = true;
            chkShow.CheckState = CheckState.Checked;
            chkShow.Location = new Point(3, 83);
            chkShow.Name = "chkShow";
            chkShow.Size = new Size(53, 17);
            chkShow.TabIndex = 5;
            chkShow.Text = "Show";
            chkShow.UseVisualStyleBackColor = true;
            chkShow.CheckedChanged += chkShow_CheckedChanged;
            // 
            // chkDoNotCross
            // 
            chkDoNotCross.AutoSize = true;
            chkDoNotCross.Checked = true;
            chkDoNotCross.CheckState = CheckState.Checked;
            chkDoNotCross.Location = new Point(3, 60);
            chkDoNotCross.Name = "chkDoNotCross";
            chkDoNotCross.Size = new Size(80, 17);
            chkDoNotCross.TabIndex = 4;
            chkDoNotCross.Text = "Don't Cross";
            chkDoNotCross.UseVisualStyleBackColor = true;
            // 
            // chkEnabled
            // 
            chkEnabled.Appearance = Appearance.Button;
            chkEnabled.Checked = true;
            chkEnabled.CheckState = CheckState.Checked;
            chkEnabled.Location = new Point(463, 43);
            chkEnabled.Name = "chkEnabled";
            chkEnabled.Size = new Size(62, 23);
            chkEnabled.TabIndex = 7;
            chkEnabled.Text = "Enabled";
            chkEnabled.TextAlign = ContentAlignment.MiddleCenter;
            chkEnabled.UseVisualStyleBackColor = true;
            chkEnabled.CheckedChanged += chkEnabled_CheckedChanged;
            // 
            // RegularOrderBox
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            AutoValidate = AutoValidate.EnableAllowFocusChange;
            BackColor = Color.Gainsboro;
            BorderStyle = BorderStyle.FixedSingle;
            Controls.Add(chkEnabled);
            Controls.Add(pnlSide);
            Controls.Add(lblType);
            Controls.Add(cmbType);
            Controls.Add(chkDoNotCross);
            Controls.Add(panel2);
            Controls.Add(chkShow);
            Controls.Add(lblAccount);
            Controls.Add(btnRemove);
            Controls.Add(cmbAccount);
            Name = "RegularOrderBox";
            Size = new Size(538, 111);
            panel2.ResumeLayout(false);
            panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)nudMaxQuantity).EndInit();
            ((System.ComponentModel.ISupportInitialize)nudVolatility).EndInit();
            ((System.ComponentModel.ISupportInitialize)trkVolatility).EndInit();
            pnlSide.ResumeLayout(false);
            pnlSide.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion
    }
}
