/*
 * A WinForms control for editing one formula-driven event order. The user picks an instrument (the
 * list's primary first, then its references), a side relative to the event, an order type, an
 * account and a time in force, and enters price and quantity formulas. GKParser turns each formula
 * into a Func<double> whose result is shown beside its button. Editing a formula disables the box
 * and overlays a FormulaEntry child until it is accepted or canceled. The instrument choices are
 * leased wrappers that are rebuilt whenever the InstrumentList changes, and GetOrder packs the
 * current state into a FormulaEventOrder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Leasing;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using BRINENOR.CALRAREN.Enumeration;
using System.Security;
using System.Linq.Expressions;

using BRINENOR.GK3.Strategies;
using System.Drawing;

namespace BRINENOR.GK3.Controls {
    /// <summary>
    /// Hosts one editable event order; Dispose detaches it from the shared InstrumentList and frees
    /// every instrument lease it holds.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public class EventOrderBox : UserControl {
        /// <summary>
        /// Source of the instrument choices; its change events are subscribed in the constructor
        /// and removed in Dispose, after which it is set to null.
        /// </summary>
        private InstrumentList _instruments;
        /// <summary>
        /// Wrappers in binding order: the primary first, then the references in list order, so a
        /// binding position maps directly to this order.
        /// </summary>
        private BindingList<EventOrderBoxInstrument> _instrumentDataSource;

        private IContainer components;
        private Panel panel8;
        private ComboBox cmbTimeInForce;
        private ComboBox cmbInstrument;
        private Label label11;
        private Label label19;
        private Button btnPrice;
        private Button btnQuantity;
        private Label lblTheoQuantity;
        private Label lblTheoPrice;
        private GroupBox grpSide;
        private RadioButton rbtnSame;
        private RadioButton rbtnOpposite;
        private Label lblType1;
        private ComboBox cmbType;
        private Label lblAccount1;
        private AccountList cmbAccount;
        private Button btnRemove;
        private CheckBox chkEnabled;
        private BindingSource instrumentBindingSource;
        private ToolTip instrumentToolTip;

        public GKParser GKParser { get; private set; }

        /// <summary>
        /// Non-null only while a formula editor overlay is open; accept and cancel both reset it to
        /// null.
        /// </summary>
        public FormulaEntry FormulaEntry { get; private set; }

        /// <summary>
        /// Applied in UpdateSelectedInstrument only when it is valid and the selected instrument
        /// shares the primary's account provider.
        /// </summary>
        public BRINENOR.CALRAREN.Account PrimaryDefaultAccount { get; set; }

        /// <summary>
        /// Validation treats a null function as a missing price formula while the box is enabled.
        /// </summary>
        public Func<double> PriceFunction { get; private set; }

        private string _priceFormula;
        public string PriceFormula {
            get { return _priceFormula; }
            set {
                this._priceFormula = value;
                // Setting a formula reparses it and refreshes the labels at once, so GKParser must
                // already be assigned.
                PriceFunction = GKParser.Parser.Parse(_priceFormula);
                UpdateUILabels();
            }
        }

        public Func<double> QuantityFunction { get; private set; }

        private string _quantityFormula;
        public string QuantityFormula {
            get { return _quantityFormula; }
            set {
                this._quantityFormula = value;
                QuantityFunction = GKParser.Parser.Parse(_quantityFormula);
                UpdateUILabels();
            }
        }

        /// <summary>
        /// Mirrors chkEnabled; it drives validation and is copied into the order built by GetOrder.
        /// </summary>
        private bool _enabled = true;

        public EventOrderBox(InstrumentList instruments, GKParser gkParser, BRINENOR.CALRAREN.Account primaryDefaultAccount, FormulaEventOrder order)
        {
            if (instruments == null) {
                throw new ArgumentNullException("instruments");
            }

            // The parser must be non-empty and not disposed, because every formula setter parses
            // through it.
            if (gkParser.IsEmpty || gkParser.IsDisposed) {
                throw new ArgumentException("gkParser is empty or disposed", "gkParser");
            }


            // Runs before anything else because every later step uses the designer-created
            // controls.
            InitializeComponent();
            FrameworkInternals.AllowFocusChange(this);

            _instruments = instruments;
            this.GKParser = gkParser;

            IInstrument primary = _instruments.Primary;

            // Replaces the designer's item strings with two OrderType values, Limit first, so
            // GetOrder can cast SelectedItem straight to OrderType.
            this.cmbType.DataSource = (from orderType in new OrderType[] { OrderType.Limit, OrderType.Market } select orderType).ToArray();
            // Index 0 selects the first declared TimeInForce value; the designer's strings are
            // replaced as well.
            cmbTimeInForce.DataSource = Enum.GetValues(typeof(TimeInForce));
            cmbTimeInForce.SelectedIndex = 0;

            this.FormulaEntry = null;

            _instrumentDataSource = new BindingList<EventOrderBoxInstrument>();
            _instrumentDataSource.Add(new EventOrderBoxInstrument(_instruments.Primary));
            foreach (IInstrument instr in _instruments.References) {
                _instrumentDataSource.Add(new EventOrderBoxInstrument(instr));
            }

            // From here cmbInstrument shows these wrappers through instrumentBindingSource.
            this.instrumentBindingSource.DataSource = new ControlBindingList(_instrumentDataSource, this);
            _instruments.PrimaryChanged += instrumentList_Changed;
            _instruments.References.CollectionChanged += instrumentList_Changed;

            this.PrimaryDefaultAccount = primaryDefaultAccount;

            // A new order defaults to the first wrapper, which is the primary, and to Limit.
            if (order == null) {
                this.instrumentBindingSource.Position = 0;
                this.cmbType.SelectedIndex = 0;
            } else {
                IInstrument instr = order.Instrument;

                this.rbtnSame.Checked = order.SameSide;
                this.rbtnOpposite.Checked = !order.SameSide;

                this.cmbType.SelectedIndex = this.cmbType.Items.IndexOf(order.OrderType);

                // A null formula is skipped, so its function stays null and validation will flag
                // that button.
                if (order.PriceFormula != null) {
                    this.PriceFormula = order.PriceFormula;
                }

                if (order.QuantityFormula != null) {
                    this.QuantityFormula = order.QuantityFormula;
                }

                // needs to be set before we assign Account to cmbAccount
                cmbAccount.AccountProvider = instr.AccountProvider;
                cmbAccount.SelectedAccount = order.Account;
                // chkEnabled starts checked, so only order.Enabled == false changes it and raises
                // chkEnabled_CheckedChanged, which disables the other controls.
                this._enabled = order.Enabled;
                this.chkEnabled.Checked = _enabled;

                // The match is by reference; if the order's instrument is no longer in the list,
                // the position is left where it was.
                for (int i = 0; i < this.instrumentBindingSource.Count; ++i) {
                    EventOrderBoxInstrument eobInstr = (EventOrderBoxInstrument)this.instrumentBindingSource[i];
                    if (eobInstr.Instrument == instr) {
                        this.instrumentBindingSource.Position = i;
                        break;
                    }
                }



                cmbTimeInForce.SelectedIndex = cmbTimeInForce.Items.IndexOf(order.TimeInForce);
            }

            // Assigning position 0 may raise no selection change, so the account provider and
            // tooltip are refreshed here directly.
            if (instrumentBindingSource.Position == 0) {
                UpdateSelectedInstrument();
            }
        }

        /// <summary>
        /// Unsubscribing keeps the InstrumentList from calling into a disposed control, and
        /// disposing each wrapper frees its instrument lease.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing){
                if (components != null)
                    components.Dispose();

                if (_instruments != null) {
                    _instruments.PrimaryChanged -= instrumentList_Changed;
                    _instruments.References.CollectionChanged -= instrumentList_Changed;
                }

                if (FormulaEntry != null) {
                    FormulaEntry.Accepted -= FormulaEntry_Accepted;
                    FormulaEntry.Canceled -= FormulaEntry_Canceled;
                }

                if (_instrumentDataSource != null) {
                    foreach (var bindingInstr in _instrumentDataSource) {
                        bindingInstr.Dispose();
                    }
                }

                this._instruments = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Turns off every input and hides Remove. A later Enable or Disable that changes the
        /// checkbox runs chkEnabled_CheckedChanged, which sets Enabled on the direct child controls
        /// again.
        /// </summary>
        public void SetReadOnly() {
            var enabledControls = new Control[] {
                this.cmbAccount,
                this.cmbType,
                this.chkEnabled,
                this.rbtnSame,
                this.rbtnOpposite,
                this.cmbInstrument,
                this.cmbTimeInForce,
                this.btnQuantity,
                this.btnPrice
            };

            var disabledControls = new Control[] {
                this.btnRemove
            };

            foreach (var control in enabledControls) {
                control.Enabled = false;
            }

            foreach (var control in disabledControls) {
                control.Visible = false;
            }
        }

        /// <summary>
        /// Throws InvalidOperationException when no instrument is selected; the combo selections
        /// are cast to OrderType and TimeInForce.
        /// </summary>
        public FormulaEventOrder GetOrder() {
            bool sameSide = rbtnSame.Checked;
            EventOrderBoxInstrument eobInstr = (EventOrderBoxInstrument)instrumentBindingSource.Current;
            IInstrument instr = (eobInstr != null) ? eobInstr.Instrument : null;
            if (instr == null) {
                throw new InvalidOperationException();
            }
            return new FormulaEventOrder(this.PriceFormula, this.QuantityFormula, sameSide, (OrderType)this.cmbType.SelectedItem, this.cmbAccount.SelectedAccount, instr, (TimeInForce)this.cmbTimeInForce.SelectedItem, _enabled, this.GKParser);
        }
        
        /// <summary>
        /// Listeners are told first, while the control is still usable; Dispose is queued with
        /// BeginInvoke so the control is not torn down inside its own click handler.
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e) {
            this.OnRemoveClicked(EventArgs.Empty);
            BeginInvoke(new Action(Dispose));
        }

        public event EventHandler RemoveClicked;
        private void OnRemoveClicked(EventArgs e) {
            EventHandler tempEvent = this.RemoveClicked;
            if (tempEvent != null) { tempEvent(this, e); }
        }

        /// <summary>
        /// Checked shows a DarkGray background with every direct child enabled. Unchecked shows
        /// White with every child disabled except the checkbox, so the user can turn it back on.
        /// Children of panel8 and grpSide follow their container.
        /// </summary>
        private void chkEnabled_CheckedChanged(object sender, EventArgs e) {
            if (chkEnabled.Checked) {
                this._enabled = true;
                chkEnabled.Text = "Enabled";
                foreach (Control ctrl in this.Controls) {
                    ctrl.Enabled = true;
                }
                this.BackColor = Color.DarkGray;
            } else {
                this._enabled = false;
                chkEnabled.Text = "Disabled";
                foreach (Control ctrl in this.Controls) {
                    ctrl.Enabled = false;
                }
                this.chkEnabled.Enabled = true;
                this.BackColor = Color.White;
            }

            // Reapplies the state to everything except Remove and the checkbox, which keep the
            // values set just above.
            foreach (var control in this.Controls.OfType<Control>().Except(new Control[]{ this.btnRemove,this.chkEnabled })) {
                control.Enabled = _enabled;
            }

            // Reruns the button Validating handlers so the red marking matches the new state; a
            // disabled box always clears it.
            ValidateChildren(ValidationConstraints.None);
        }

        /// <summary>
        /// Unchecking first disables the existing controls. The editor is added afterwards, so it
        /// is not caught by that disabling loop. It is brought to the front to cover the box.
        /// </summary>
        private void btnQuantity_Click(object sender, EventArgs e) {
            chkEnabled.Checked = false;
            // The editor starts from the current quantity formula; its Type decides which formula
            // the accepted text replaces.
            FormulaEntry = new FormulaEntry(BRINENOR.GK3.Enumeration.FormulaEditType.Quantity, QuantityFormula, this.GKParser, 0.0);
            this.Controls.Add(this.FormulaEntry);
            FormulaEntry.BringToFront();
            FormulaEntry.Accepted += FormulaEntry_Accepted;
            FormulaEntry.Canceled += FormulaEntry_Canceled;
        }

        private void btnPrice_Click(object sender, EventArgs e) {
            chkEnabled.Checked = false;
            FormulaEntry = new FormulaEntry(BRINENOR.GK3.Enumeration.FormulaEditType.Price, PriceFormula, this.GKParser, 0.0);
            this.Controls.Add(this.FormulaEntry);
            FormulaEntry.BringToFront();
            FormulaEntry.Accepted += FormulaEntry_Accepted;
            FormulaEntry.Canceled += FormulaEntry_Canceled;
        }

        /// <summary>
        /// Re-enables the box, then stores the text: Price updates the price formula and every
        /// other type updates the quantity formula. Each setter reparses the formula and refreshes
        /// the labels before validation recolors the buttons.
        /// </summary>
        void FormulaEntry_Accepted(object sender, EventArgs args) {
            FormulaEntry fe = sender as FormulaEntry;

            Enable();

            if (fe.Type == BRINENOR.GK3.Enumeration.FormulaEditType.Price) {
                this.PriceFormula = fe.Formula;
            } else {
                this.QuantityFormula = fe.Formula;
            }

            ValidateChildren(ValidationConstraints.None);

            FormulaEntry = null;
        }

        /// <summary>
        /// The formulas are left untouched; only the box is re-enabled.
        /// </summary>
        void FormulaEntry_Canceled(object sender, EventArgs args) {
            Enable();
            FormulaEntry = null;
        }

        /// <summary>
        /// Both go through the checkbox, so chkEnabled_CheckedChanged does the work; nothing
        /// happens if the box is already in that state.
        /// </summary>
        public void Enable() {
            chkEnabled.Checked = true;
        }

        public void Disable() {
            chkEnabled.Checked = false;
        }

        /// <summary>
        /// Fails only while enabled with no quantity function; a disabled box never blocks
        /// validation.
        /// </summary>
        private void btnQuantity_Validating(object sender, CancelEventArgs e) {

            e.Cancel = (QuantityFunction == null && _enabled);
            if (e.Cancel) {
                this.btnQuantity.BackColor = Color.Red;
                this.btnQuantity.ForeColor = Color.White;
            } else {
                this.btnQuantity.BackColor = Color.Transparent;
                this.btnQuantity.ForeColor = Color.Black;
            }
        }

        private void btnPrice_Validating(object sender, CancelEventArgs e) {

            e.Cancel = (PriceFunction == null && _enabled);
            if (e.Cancel) {
                this.btnPrice.BackColor = Color.Red;
                this.btnPrice.ForeColor = Color.White;
            } else {
                this.btnPrice.BackColor = Color.Transparent;
                this.btnPrice.ForeColor = Color.Black;
            }
        }


        /// <summary>
        /// The rebuild runs through ControlHelper.Post. It remembers the selected instrument, swaps
        /// in fresh wrappers and reselects that instrument by its new index. Example: if the
        /// selection was References[1] and a primary exists, the primary lands at 0, References[0]
        /// at 1 and the selection at 2. If the instrument is gone, the selection falls back to 0.
        /// </summary>
        private void instrumentList_Changed(object sender, EventArgs e) {

            ControlHelper.Post(this, () => {
                UpdateUILabels();

                EventOrderBoxInstrument eobInstr = (EventOrderBoxInstrument)instrumentBindingSource.Current;
                IInstrument instr = (eobInstr != null) ? eobInstr.Instrument : null;
                int position = 0;

                _instrumentDataSource.RaiseListChangedEvents = false;

                // The old wrappers are copied out before Clear so their leases can still be freed
                // afterwards.
                var oldList = _instrumentDataSource.ToList();
                _instrumentDataSource.Clear();
                foreach (var bindingInstr in oldList) {
                    bindingInstr.Dispose();
                }

                IInstrument primary = _instruments.Primary;
                if (primary != null) {

                    if (primary == instr) {
                        position = _instrumentDataSource.Count;
                    }

                    _instrumentDataSource.Add(new EventOrderBoxInstrument(primary));
                }

                foreach (IInstrument instr2 in _instruments.References) {
                    if (instr2 == instr) {
                        position = _instrumentDataSource.Count;
                    }
                    _instrumentDataSource.Add(new EventOrderBoxInstrument(instr2));
                }

                _instrumentDataSource.RaiseListChangedEvents = true;
                _instrumentDataSource.ResetBindings();

                if (position >= 0) {
                    instrumentBindingSource.Position = position;
                }

                UpdateSelectedInstrument();
            });
        }

        /// <summary>
        /// Evaluates both functions on every call, formatted with the invariant culture. Quantity
        /// is floored, so 12.7 shows as 12 and -0.5 as -1. A missing function shows an empty label.
        /// </summary>
        public void UpdateUILabels() {
            lblTheoPrice.Text = (this.PriceFunction != null) ? PriceFunction().ToString(System.Globalization.CultureInfo.InvariantCulture) : String.Empty;
            lblTheoQuantity.Text = (this.QuantityFunction != null) ? Math.Floor(QuantityFunction()).ToString(System.Globalization.CultureInfo.InvariantCulture) : String.Empty;
        }

        private void cmbInstrument_SelectedIndexChanged(object sender, EventArgs e) {
            UpdateSelectedInstrument();
        }

        /// <summary>
        /// Keeps the tooltip in step with the selection and swaps the account provider only when it
        /// differs, so an account already chosen survives reselecting an instrument with the same
        /// provider. No selection clears the provider.
        /// </summary>
        private void UpdateSelectedInstrument() {
            EventOrderBoxInstrument eobInstr = cmbInstrument.SelectedItem as EventOrderBoxInstrument;
            instrumentToolTip.SetToolTip(cmbInstrument, (eobInstr != null) ? eobInstr.ToString() : null);
            IInstrument instr = (eobInstr != null) ? eobInstr.Instrument : null;
            if (instr == null) {
                cmbAccount.AccountProvider = null;
                return;
            }

            IAccountProvider accountProvider = instr.AccountProvider;
            if (cmbAccount.AccountProvider != accountProvider) {
                cmbAccount.AccountProvider = accountProvider;


                if (this.PrimaryDefaultAccount.IsValid && (accountProvider == this._instruments.Primary.AccountProvider)) {
                    cmbAccount.SelectedAccount = this.PrimaryDefaultAccount;
                }


            }
        }

        /// <summary>
        /// Reparses the non-empty formulas without changing their text; an empty formula keeps its
        /// current function. The labels are then reevaluated.
        /// </summary>
        public void InvalidateFormulas() {
            if (!String.IsNullOrEmpty(this.PriceFormula)) {
                this.PriceFunction = GKParser.Parser.Parse(this.PriceFormula);
            }
            if (!String.IsNullOrEmpty(this.QuantityFormula)) {
                this.QuantityFunction = GKParser.Parser.Parse(this.QuantityFormula);
            }
            UpdateUILabels();
        }

        /// <summary>
        /// Designer layout. The item strings set here for cmbType and cmbTimeInForce are replaced
        /// by the constructor's data sources. chkEnabled starts checked, and AutoValidate lets
        /// focus leave a control that fails validation.
        /// </summary>
        private void InitializeComponent() {
            this.components = new Container();
            this.panel8 = new Panel();
            this.cmbTimeInForce = new ComboBox();
            this.cmbInstrument = new ComboBox();
            this.instrumentBindingSource = new BindingSource(this.components);
            this.label11 = new Label();
            this.label19 = new Label();
            this.btnPrice = new Button();
            this.btnQuantity = new Button();
            this.lblTheoQuantity = new Label();
            this.lblTheoPrice = new Label();
            this.grpSide = new GroupBox();
            this.rbtnSame = new RadioButton();
            this.rbtnOpposite = new RadioButton();
            this.lblType1 = new Label();
            this.cmbType = new ComboBox();
            this.lblAccount1 = new Label();
            this.cmbAccount = new AccountList();
            this.btnRemove = new Button();
            this.chkEnabled = new CheckBox();
            this.instrumentToolTip = new ToolTip(this.components);
            this.panel8.SuspendLayout();
            ((ISupportInitialize)this.instrumentBindingSource).BeginInit();
            this.grpSide.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel8
            // 
            this.panel8.BackColor = Color.Transparent;
            this.panel8.BorderStyle = BorderStyle.FixedSingle;
            this.panel8.Controls.Add(this.cmbTimeInForce);
            this.panel8.Controls.Add(this.cmbInstrument);
            this.panel8.Controls.Add(this.label11);
            this.panel8.Controls.Add(this.label19);
            this.panel8.Controls.Add(this.btnPrice);
            this.panel8.Controls.Add(this.btnQuantity);
            this.panel8.Controls.Add(this.lblTheoQuantity);
            this.panel8.Controls.Add(this.lblTheoPrice);
            this.panel8.Location = new Point(89, 31);
            this.panel8.Name = "panel8";
            this.panel8.Size = new Size(365, 70);
            this.panel8.TabIndex = 12;
            // 
            // cmbTimeInForce
            // 
            this.cmbTimeInForce.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbTimeInForce.FlatStyle = FlatStyle.System;
            this.cmbTimeInForce.FormattingEnabled = true;
            this.cmbTimeInForce.Items.AddRange(new object[] { "DAY", "GTC", "FAK", "GTD" });
            this.cmbTimeInForce.Location = new Point(83, 41);
            this.cmbTimeInForce.Name = "cmbTimeInForce";
            this.cmbTimeInForce.Size = new Size(121, 21);
            this.cmbTimeInForce.TabIndex = 20014;
            // 
            // cmbInstrument
            // 
            this.cmbInstrument.DataSource = this.instrumentBindingSource;
            this.cmbInstrument.DisplayMember = "ShortDescription";
            this.cmbInstrument.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbInstrument.DropDownWidth = 242;
            this.cmbInstrument.FlatStyle = FlatStyle.System;
            this.cmbInstrument.FormattingEnabled = true;
            this.cmbInstrument.Location = new Point(83, 7);
            this.cmbInstrument.Name = "cmbInstrument";
            this.cmbInstrument.Size = new Size(121, 21);
            this.cmbInstrument.TabIndex = 20013;
            this.cmbInstrument.SelectedIndexChanged += new EventHandler(this.cmbInstrument_SelectedIndexChanged);
            // 
            // instrumentBindingSource
            // 
            this.instrumentBindingSource.DataSource = typeof(EventOrderBoxInstrument);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new Point(5, 44);
            this.label11.Name = "label11";
            this.label11.Size = new Size(72, 13);
            this.label11.TabIndex = 20012;
            this.label11.Text = "Time In Force";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new Point(21, 10);
            this.label19.Name = "label19";
            this.label19.Size = new Size(56, 13);
            this.label19.TabIndex = 20010;
            this.label19.Text = "Instrument";
            // 
            // btnPrice
            // 
            this.btnPrice.FlatStyle = FlatStyle.System;
            this.btnPrice.ForeColor = Color.Black;
            this.btnPrice.Location = new Point(210, 41);
            this.btnPrice.Name = "btnPrice";
            this.btnPrice.Size = new Size(77, 21);
            this.btnPrice.TabIndex = 20004;
            this.btnPrice.Text = "Edit Price";
            this.btnPrice.UseVisualStyleBackColor = true;
            this.btnPrice.Click += new EventHandler(this.btnPrice_Click);
            this.btnPrice.Validating += new CancelEventHandler(this.btnPrice_Validating);
            // 
            // btnQuantity
            // 
            this.btnQuantity.FlatStyle = FlatStyle.System;
            this.btnQuantity.ForeColor = Color.Black;
            this.btnQuantity.Location = new Point(210, 7);
            this.btnQuantity.Name = "btnQuantity";
            this.btnQuantity.Size = new Size(77, 21);
            this.btnQuantity.TabIndex = 20002;
            this.btnQuantity.Text = "Edit Qty";
            this.btnQuantity.UseVisualStyleBackColor = true;
            this.btnQuantity.Click += new EventHandler(this.btnQuantity_Click);
            this.btnQuantity.Validating += new CancelEventHandler(this.btnQuantity_Validating);
            // 
            // lblTheoQuantity
            // 
            this.lblTheoQuantity.AutoEllipsis = true;
            this.lblTheoQuantity.ForeColor = Color.Black;
            this.lblTheoQuantity.Location = new Point(293, 11);
            this.lblTheoQuantity.Name = "lblTheoQuantity";
            this.lblTheoQuantity.Size = new Size(67, 12);
            this.lblTheoQuantity.TabIndex = 20007;
            this.lblTheoQuantity.Text = "Result";
            // 
            // lblTheoPrice
            // 
            this.lblTheoPrice.AutoEllipsis = true;
            this.lblTheoPrice.ForeColor = Color.Black;
            this.lblTheoPrice.Location = new Point(293, 45);
            this.lblTheoPrice.Name = "lblTheoPrice";
            this.lblTheoPrice.Size = new Size(67, 13);
            this.lblTheoPrice.TabIndex = 20008;
            this.lblTheoPrice.Text = "Result";
            // 
            // grpSide
            // 
            this.grpSide.Controls.Add(this.rbtnSame);
            this.grpSide.Controls.Add(this.rbtnOpposite);
            this.grpSide.Location = new Point(3, 19);
            this.grpSide.Name = "grpSide";
            this.grpSide.Size = new Size(80, 70);
            this.grpSide.TabIndex = 11;
            this.grpSide.TabStop = false;
            this.grpSide.Text = "Side";
            // 
            // rbtnSame
            // 
            this.rbtnSame.AutoSize = true;
            this.rbtnSame.Checked = true;
            this.rbtnSame.Location = new Point(12, 19);
            this.rbtnSame.Name = "rbtnSame";
            this.rbtnSame.Size = new Size(52, 17);
            this.rbtnSame.TabIndex = 1;
            this.rbtnSame.TabStop = true;
            this.rbtnSame.Text = "Same";
            this.rbtnSame.UseVisualStyleBackColor = true;
            // 
            // rbtnOpposite
            // 
            this.rbtnOpposite.AutoSize = true;
            this.rbtnOpposite.Location = new Point(11, 42);
            this.rbtnOpposite.Name = "rbtnOpposite";
            this.rbtnOpposite.Size = new Size(67, 17);
            this.rbtnOpposite.TabIndex = 0;
            this.rbtnOpposite.Text = "Opposite";
            this.rbtnOpposite.UseVisualStyleBackColor = true;
            // 
            // lblType1
            // 
            this.lblType1.AutoSize = true;
            this.lblType1.Location = new Point(86, 6);
            this.lblType1.Name = "lblType1";
            this.lblType1.Size = new Size(31, 13);
            this.lblType1.TabIndex = 10;
            this.lblType1.Text = "Type";
            // 
            // cmbType
            // 
            this.cmbType.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbType.FlatStyle = FlatStyle.System;
            this.cmbType.FormattingEnabled = true;
            this.cmbType.Items.AddRange(new object[] { "Limit", "Stop", "Stop-Limit", "Market-Limit", "Market" });
            this.cmbType.Location = new Point(123, 3);
            this.cmbType.Name = "cmbType";
            this.cmbType.Size = new Size(83, 21);
            this.cmbType.TabIndex = 9;
            // 
            // lblAccount1
            // 
            this.lblAccount1.AutoSize = true;
            this.lblAccount1.Location = new Point(212, 6);
            this.lblAccount1.Name = "lblAccount1";
            this.lblAccount1.Size = new Size(47, 13);
            this.lblAccount1.TabIndex = 7;
            this.lblAccount1.Text = "Account";
            // 
            // cmbAccount
            // 
            this.cmbAccount.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbAccount.FlatStyle = FlatStyle.System;
            this.cmbAccount.Location = new Point(265, 3);
            this.cmbAccount.Name = "cmbAccount";
            this.cmbAccount.Size = new Size(102, 21);
            this.cmbAccount.Sorted = true;
            this.cmbAccount.TabIndex = 6;
            // 
            // btnRemove
            // 
            this.btnRemove.FlatStyle = FlatStyle.System;
            this.btnRemove.Location = new Point(383, 3);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new Size(71, 21);
            this.btnRemove.TabIndex = 4;
            this.btnRemove.Text = "Remove";
            this.btnRemove.UseVisualStyleBackColor = true;
            this.btnRemove.Click += new EventHandler(this.btnRemove_Click);
            // 
            // chkEnabled
            // 
            this.chkEnabled.Appearance = Appearance.Button;
            this.chkEnabled.Checked = true;
            this.chkEnabled.CheckState = CheckState.Checked;
            this.chkEnabled.FlatStyle = FlatStyle.System;
            this.chkEnabled.Location = new Point(463, 43);
            this.chkEnabled.Name = "chkEnabled";
            this.chkEnabled.Size = new Size(62, 23);
            this.chkEnabled.TabIndex = 13;
            this.chkEnabled.Text = "Enabled";
            this.chkEnabled.TextAlign = ContentAlignment.MiddleCenter;
            this.chkEnabled.UseVisualStyleBackColor = true;
            this.chkEnabled.CheckedChanged += new EventHandler(this.chkEnabled_CheckedChanged);
            // 
            // EventOrderBox
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.AutoValidate = AutoValidate.EnableAllowFocusChange;
            this.BackColor = Color.DarkGray;
            this.BorderStyle = BorderStyle.FixedSingle;
            this.Controls.Add(this.chkEnabled);
            this.Controls.Add(this.panel8);
            this.Controls.Add(this.grpSide);
            this.Controls.Add(this.lblType1);
            this.Controls.Add(this.btnRemove);
            this.Controls.Add(this.cmbType);
            this.Controls.Add(this.cmbAccount);
            this.Controls.Add(this.lblAccount1);
            this.Name = "EventOrderBox";
            this.Size = new Size(538, 111);
            this.panel8.ResumeLayout(false);
            this.panel8.PerformLayout();
            ((ISupportInitialize)this.instrumentBindingSource).EndInit();
            this.grpSide.ResumeLayout(false);
            this.grpSide.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

    }

    /// <summary>
    /// Holds a lease on one instrument through that instrument's LeaseStore and exposes it to the
    /// combo; once disposed, Instrument is null and ToString returns an empty string.
    /// </summary>
    internal class EventOrderBoxInstrument : IReferenceLessee, IDisposable {
        private LeasedReference<IInstrument> _instrumentRef;
        public EventOrderBoxInstrument(IInstrument instrument) {
            // Registers this wrapper as the lessee, which Free checks before releasing.
            _instrumentRef = instrument.LeaseStore.Add<IInstrument>(this);
        }

        public override string ToString() {
            IInstrument instr = this.Instrument;
            return (instr != null) ? instr.ShortDescription : String.Empty;
        }

        public IInstrument Instrument {
            get {
                return (_instrumentRef != null) ? _instrumentRef.Reference : null;
            }
        }

        /// <summary>
        /// Releases only leases held by this wrapper; a lease held by another lessee throws
        /// ArgumentException.
        /// </summary>
        public void Free(LeasedReference leasedRef) {
            if (leasedRef.Lessee != this) {
                throw new ArgumentException("I don't own this lease", "leasedRef");
            }

            leasedRef.Free();
        }


        /// <summary>
        /// Reports no lease root for any lease.
        /// </summary>
        public ILeaseRoot GetLeaseRoot(LeasedReference leasedRef) {
            return null;
        }


        /// <summary>
        /// Frees the lease once; a second call does nothing because the reference is already null.
        /// </summary>
        public void Dispose() {
            if (_instrumentRef != null) {
                _instrumentRef.Free();
                _instrumentRef = null;
            }
        }
    }

}
