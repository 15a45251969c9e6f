/*
 * A Windows Forms dialog that builds a spread instrument from legs chosen in an instrument picker,
 * checks the input and registers the result in Core.InstrumentSet. The parameterless constructor
 * starts an empty form for a new spread, while Open fills one in from an existing SpreadInstrument
 * and allows only one such form per instrument. Adding a leg, removing one, or changing a leg's
 * price multiplier recomputes the display decimals from the leg price increments. CreateInstrument
 * does every save. The edited spread is held through a lease that Free can cancel.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Properties;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Leasing;
using BRINENOR.SpreadBandit;

namespace BRINENOR.GK3.Forms
{
	internal class SpreadStrategyForm : Form, IReferenceLessee
	{
		/// <summary>
		/// Shared by all forms. Open adds an instrument here and the form's FormClosed handler
		/// removes it, so a second Open for a spread that is already being edited does nothing.
		/// </summary>
		private static readonly HashSet<IInstrument> s_spreadsBeingEdited = new HashSet<IInstrument>();
		/// <summary>
		/// Read from the designer's placeholder colour after Initialize. txtName_Enter and
		/// txtName_Leave tell placeholder text from a real name by checking whether ForeColor is
		/// Black.
		/// </summary>
		private readonly Color _emptyNameColor;
		/// <summary>
		/// Because the dictionary is sorted, Values follow enum order, and that order fixes the
		/// combo box list and its index-0 default.
		/// </summary>
		private readonly ReadOnlyDictionary<PriceDisplayMode, PriceMode> _priceModes;
		/// <summary>
		/// Lease on the spread being edited. It is null for a new spread and after Free, and
		/// CreateInstrument then saves without detaching anything.
		/// </summary>
		private LeasedReference<IInstrument> _instrument;

		/// <summary>
		/// Description is a property because binding through DisplayMember resolves properties, not
		/// fields.
		/// </summary>
		private struct PriceMode
		{
			public string Description { get; set; }
			public PriceDisplayMode EnumMember;
			/// <summary>
			/// Five sample prices, shown left to right in pmx1 to pmx5.
			/// </summary>
			public Tuple<string, string, string, string, string> Examples;
		}

		private enum UpdateNoLegsSelectedVisibleType
		{
			Initialize, Adding, Removed
		}

		/// <summary>
		/// _priceModes must exist before Initialize, because Initialize binds the combo box to its
		/// values.
		/// </summary>
		public SpreadStrategyForm()
		{
			_priceModes = new SortedDictionary<PriceDisplayMode, PriceMode>{
				{ PriceDisplayMode.Decimal, new PriceMode {
					EnumMember = PriceDisplayMode.Decimal,
					Description = "Decimal",
					Examples = Tuple.Create("4.0375", "0.0375", "0", "-0.0375", "-4.0375")
				} },
				{ PriceDisplayMode.FractionalNumeratorOnly, new PriceMode {
					EnumMember = PriceDisplayMode.FractionalNumeratorOnly,
					Description = "Fractional (Numerator Only)",
					Examples = Tuple.Create("4 + 3", "0 + 3", "0", "0 - 3", "-4 - 3")
				} },
				{ PriceDisplayMode.FractionalFull, new PriceMode {
					EnumMember = PriceDisplayMode.FractionalFull,
					Description = "Fractional (Full)",
					Examples = Tuple.Create("4 + 3 / 400", "3 / 400", "0", "-3 / 400", "-4 - 3 / 400")
				} }
			}.AsReadOnly();
			Initialize();
			_emptyNameColor = txtName.ForeColor;
		}

		/// <summary>
		/// Runs the base constructor first, then overwrites the empty form's defaults with the
		/// spread's values.
		/// </summary>
		private SpreadStrategyForm(SpreadInstrument spreadInstrument)
			: this()
		{
			// HACK: some duplication with constructor
			_instrument = spreadInstrument.LeaseStore.Add(this);
			txtName.Text = spreadInstrument.Identifier[0].Text;
			txtName.ForeColor = Color.Black;
			using (flpLegs.SuspendLayoutBlock())
			{
				// Called while the panel still holds only lblNoLegsSelected, so the label is
				// hidden before any leg arrives.
				UpdateNoLegsSelectedVisible(UpdateNoLegsSelectedVisibleType.Adding);
				foreach (var leg in spreadInstrument.Legs.Select(leg => new LegControl(leg)))
				{
					leg.RemoveClicked += legControl_RemoveClicked;
					leg.PriceMultiplierChanged += Leg_PriceMultiplierChanged;
					flpLegs.Controls.Add(leg);
				}
			}
			// Auto mode computes the decimals first. If the spread's stored NativeDecimals differ,
			// the stored value wins and auto is switched off. For example, computed 4 and stored 2
			// leave 2 with AutoCalculate unchecked.
			UpdateDecimalPlaces();
			var decimals = spreadInstrument.NativeDecimals;
			if (nudDisplayDecimals.Value != decimals)
			{
				// sloppy; conflict with chkAutoDecimals.CheckedChanged
				nudDisplayDecimals.Value = decimals;
				chkAutoDecimals.Checked = false;
			}
			txtSyntheticAccount.Text = spreadInstrument.Accounts[0].Text;
			// HACK: this is not quite exact
			cmbPriceMode.SelectedItem = _priceModes[spreadInstrument.PriceDisplayMode];
			// Save & New applies only to new spreads, so in practice btnSaveNew_Click runs only
			// while _instrument is null.
			btnSaveNew.Visible = false;
		}

		public static void Open(SpreadInstrument instrument)
		{
			if (s_spreadsBeingEdited.Add(instrument))
			{
				var form = new SpreadStrategyForm(instrument);
				form.FormClosed += (sender, e) => s_spreadsBeingEdited.Remove(instrument);
				form.Show();
			}
		}

		/// <summary>
		/// Shared by the constructor and by btnSaveNew_Click, which rebuilds the controls through
		/// it. Setting DataSource and SelectedIndex raises cmbPriceMode_SelectedIndexChanged, which
		/// fills the example labels.
		/// </summary>
		private void Initialize()
		{
			InitializeComponent();
			// seriously?
			// http://stackoverflow.com/questions/636730/c-sharp-flowlayoutpanel-setting-width
			flpLegs.VerticalScroll.Maximum = 0;
			flpLegs.HorizontalScroll.Visible = true;
			UpdateNoLegsSelectedVisible(UpdateNoLegsSelectedVisibleType.Initialize);
			cmbPriceMode.DisplayMember = "Description";
			cmbPriceMode.DataSource = _priceModes.Values.ToList();
			cmbPriceMode.SelectedIndex = 0;
		}

		#region Event Handlers

		/// <summary>
		/// The decimals controls are editable only in Decimal mode, and the spinner only while
		/// AutoCalculate is off. The fractional modes lock both.
		/// </summary>
		private void cmbPriceMode_SelectedIndexChanged(object sender, EventArgs e)
		{
			var priceMode = (PriceMode)cmbPriceMode.SelectedItem;
			pmx1.Text = priceMode.Examples.Item1;
			pmx2.Text = priceMode.Examples.Item2;
			pmx3.Text = priceMode.Examples.Item3;
			pmx4.Text = priceMode.Examples.Item4;
			pmx5.Text = priceMode.Examples.Item5;
			if (priceMode.EnumMember == PriceDisplayMode.Decimal)
			{
				nudDisplayDecimals.Enabled = !chkAutoDecimals.Checked;
				chkAutoDecimals.Enabled = true;
			}
			else
			{
				nudDisplayDecimals.Enabled = false;
				chkAutoDecimals.Enabled = false;
			}
		}

		private void instrumentPicker_SelectedInstrumentChanged(object sender, EventArgs e)
		{
			// can't add leg if there's no instrument selected
			btnAddLeg.Enabled = instrumentPicker.SelectedInstrument is IInstrumentAdapter;
		}

		/// <summary>
		/// AddLeg subscribes RemoveClicked, and the multiplier event is wired here. The decimals
		/// are then recomputed with the new leg included.
		/// </summary>
		private void btnAddLeg_Click(object sender, EventArgs e)
		{
			var legControl = new LegControl(instrumentPicker.SelectedInstrument);
			AddLeg(legControl);
			legControl.PriceMultiplierChanged += Leg_PriceMultiplierChanged;
			UpdateDecimalPlaces();
		}

		private void Leg_PriceMultiplierChanged(object sender, EventArgs e)
		{
			UpdateDecimalPlaces();
		}

		/// <summary>
		/// Takes the scale of the GCD of the per-leg increments (multiplier times native
		/// increment). For example, increments 0.25 and 2 × 0.01 = 0.02 give gcd(0.25, 0.02) =
		/// 0.01, whose scale is 2, so 2 decimals. With no legs, or any undiscovered leg, gcd stays
		/// decimal.MaxValue, whose scale is 0.
		/// </summary>
		private void UpdateDecimalPlaces()
		{
			var legControls = flpLegs.Controls.OfType<LegControl>().ToList();
			if (chkAutoDecimals.Checked)
			{
				var branchCount = legControls.Count;
				Debug.Assert(branchCount > 0);
				var gcd = decimal.MaxValue; // is never visible to user
				foreach (var legControl in legControls)
				{
					var inst = legControl.Instrument;
					if (inst.DiscoveryState != DiscoveryState.Discovered)
					{
						gcd = decimal.MaxValue;
						break;
					}
					// The double-to-decimal conversion rounds to 15 significant digits, so a
					// double such as 0.1 becomes exactly 0.1m.
					var nativeIncrement = (decimal)(double)inst.PriceIncrement;
					var legIncrement = (decimal)legControl.PriceMultiplier * nativeIncrement;
					// assume there can't be more than 28 decimal places
					// save some time checking for overflow
					if (gcd == decimal.MaxValue)
						gcd = legIncrement;
					else
						gcd = ComputeGCD(gcd, legIncrement);
				}
				// GetBits isn't susceptible to floating-point imprecision like Math.Log10 or Math.Floor(Math.Log10(1/gcd))
				// HACK: assume there's no overflow and taking 3rd element is equivalent to ceiling(log10(1/gcd))
				nudDisplayDecimals.Value = BitConverter.GetBytes(decimal.GetBits(gcd)[3])[2];
			}
		}

		/// <summary>
		/// Euclid on exact decimal remainders, with signs dropped. For example, 0.25 % 0.02 = 0.01,
		/// then 0.02 % 0.01 = 0, so the result is 0.01. If b is 0, the result is |a|.
		/// </summary>
		private static decimal ComputeGCD(decimal a, decimal b)
		{
			// http://en.wikipedia.org/wiki/Euclidean_algorithm
			a = Math.Abs(a);
			b = Math.Abs(b);
			while (b != 0)
			{
				var temp = b;
				b = a % b;
				a = temp;
			}
			return a;
		}

		/// <summary>
		/// Removes leg from flow layout panel
		/// </summary>
		private void legControl_RemoveClicked(object sender, EventArgs e)
		{
			RemoveLeg((LegControl)sender);
			UpdateDecimalPlaces();
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			Close();
		}

		/// <summary>
		/// Returns true only when the new spread was added. Every refusal after the spread is built
		/// disposes it. Checks run in this order: working orders, zero multipliers, at least one
		/// active quoting leg, price increment, name uniqueness, detach, and finally the add.
		/// </summary>
		private bool CreateInstrument()
		{
			var existing = _instrument != null ? _instrument.Reference : null;
			if (existing != null)
			{
				// Working orders block overwriting, and that check, like every other refusal, comes
				// before the detach so a refused save leaves the existing spread attached.
				if (existing.Orders.Values.Any(x => x.SimpleStatus == SimpleOrderStatus.Working))
				{
					// you can't lift DOMs etc. with a spread
					MessageBox.Show(this, "You cannot overwrite an existing spread which has working orders.", Assembly.GetExecutingAssembly().GetName().Name,
									MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}
			}
			// Controls.Count also counts the label, so it is at least the leg count and serves
			// only as a capacity hint.
			var legControls = EnumerableHelper.ToList(flpLegs.Controls.OfType<LegControl>(), flpLegs.Controls.Count);
			var anyValidating = false;
			foreach (var legControl in legControls)
			{
				if (legControl.ActiveQuoting)
					anyValidating = true;
				if (legControl.PriceMultiplier == 0)
				{
					MessageBox.Show(this, "You cannot have a price multiplier of 0.", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}
				if (legControl.OrderMultiplier == 0)
				{
					MessageBox.Show(this, "You cannot have an order multiplier of 0.", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}
			}
			if (!anyValidating)
			{
				MessageBox.Show(this, "You must have at least one active quoting leg.", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			var legs = EnumerableHelper.ToList(flpLegs.Controls.OfType<LegControl>().Select(legControl => legControl.Leg), flpLegs.Controls.Count);
			var spreadInstrument = new SpreadInstrument(Program.GetSpreadBanditCore(true),
													 new InstrumentIdentifier("Spreader", new SingleElement<InstrumentIdentifier.Facet>(new InstrumentIdentifier.Facet(txtName.Text))), legs,
													 (uint)nudDisplayDecimals.Value, ((PriceMode)cmbPriceMode.SelectedItem).EnumMember, new SingleElement<Account>(new Account(txtSyntheticAccount.Text)));
			// 10E-7 is 0.000001.
			if (spreadInstrument.PriceIncrement < 10E-7)
			{
				spreadInstrument.Dispose();
				MessageBox.Show(this, "The price increment for the resulting spread is too low", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			// A name held by an instrument other than the existing spread is refused before the detach.
			if (Program.Instruments.Consume(x => x.Any(i => i != existing && i.Identifier == spreadInstrument.Identifier)))
			{
				spreadInstrument.Dispose();
				MessageBox.Show(this, "Spread must have a unique name.", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			// try to detach the existing spread
			if (existing != null && !InstrumentHelper.BeginDetach(existing, this, "Spread cannot be saved"))
			{
				spreadInstrument.Dispose();
				return false;
			}
			// A second uniqueness check, made by the set itself after detaching.
			if (!Core.InstrumentSet.AddInstrument(spreadInstrument))
			{
				spreadInstrument.Dispose();
				MessageBox.Show(this, "Spread must have a unique name.", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			return true;
		}


		private void btnSaveClose_Click(object sender, EventArgs e)
		{
			if (!CreateInstrument())
				return;
			this.Post(Close);
		}

		/// <summary>
		/// Resets the form by rebuilding every control. Controls.Clear drops the old ones and
		/// Initialize recreates the defaults.
		/// </summary>
		private void btnSaveNew_Click(object sender, EventArgs e)
		{
			if (!CreateInstrument())
				return;
			// HACK reinitialize all components, I imagine there's a better way to reset all of the values
			if (components != null)
				components.Dispose();
			Controls.Clear();
			Initialize();
		}

		private void txtName_Enter(object sender, EventArgs e)
		{
			if (txtName.ForeColor != Color.Black)
			{
				txtName.Text = "";
				txtName.ForeColor = Color.Black;
			}
		}

		private void txtName_Leave(object sender, EventArgs e)
		{
			if (txtName.Text == "")
			{
				txtName.Text = "Enter strategy name";
				txtName.ForeColor = _emptyNameColor;
			}
		}

		#endregion

		/// <summary>
		/// The picker item is consumed before the leg appears. RemoveLeg later gives it back with
		/// the leg's instrument.
		/// </summary>
		private void AddLeg(LegControl legControl)
		{
			instrumentPicker.ConsumeItem();
			using (flpLegs.SuspendLayoutBlock())
			{
				UpdateNoLegsSelectedVisible(UpdateNoLegsSelectedVisibleType.Adding);
				flpLegs.Controls.Add(legControl);
			}
			legControl.RemoveClicked += legControl_RemoveClicked;
		}

		/// <summary>
		/// Removing the leg before updating visibility lets a count of 1 mean the panel is now
		/// empty.
		/// </summary>
		private void RemoveLeg(LegControl legControl)
		{
			legControl.RemoveClicked -= legControl_RemoveClicked;
			using (flpLegs.SuspendLayoutBlock())
			{
				flpLegs.Controls.Remove(legControl);
				UpdateNoLegsSelectedVisible(UpdateNoLegsSelectedVisibleType.Removed);
			}
			instrumentPicker.UnconsumeItem(legControl.Instrument);
		}

		/// <summary>
		/// lblNoLegsSelected is always a child of flpLegs, so a count of 1 means no legs. Adding is
		/// called before insertion and Removed after removal, so only the first added leg and the
		/// last removed leg change the label.
		/// </summary>
		private void UpdateNoLegsSelectedVisible(UpdateNoLegsSelectedVisibleType x)
		{
			var noLegs = flpLegs.Controls.Count == 1; // 1 for lblNoLegsSelected
			switch (x)
			{
			case UpdateNoLegsSelectedVisibleType.Initialize:
				lblNoLegsSelected.Visible = noLegs;
				break;
			case UpdateNoLegsSelectedVisibleType.Adding:
				if (noLegs)
					lblNoLegsSelected.Visible = false;
				break;
			case UpdateNoLegsSelectedVisibleType.Removed:
				if (noLegs)
					lblNoLegsSelected.Visible = true;
				break;
			}
		}

		// sloppy
		private void chkAutoDecimals_CheckedChanged(object sender, EventArgs e)
		{
			nudDisplayDecimals.Enabled = !chkAutoDecimals.Checked;
		}

		#region IReferenceLessee\Implementation

		/// <summary>
		/// Checks that the lease belongs to this form and returns null as its root.
		/// </summary>
		public ILeaseRoot GetLeaseRoot(LeasedReference leasedRef)
		{
			if (leasedRef == null)
				throw new ArgumentNullException("leasedRef");
			if (leasedRef.Lessee != this)
				throw new ArgumentException("leasedRef is not mine", "leasedRef");
			return null;
		}

		/// <summary>
		/// Releases the lease and clears _instrument, so a later save is made as a new spread with
		/// nothing detached.
		/// </summary>
		public void Free(LeasedReference leasedRef)
		{
			if (leasedRef == null)
				throw new ArgumentNullException("leasedRef");
			if (leasedRef.Lessee != this)
				throw new ArgumentException("leasedRef is not mine", "leasedRef");
			leasedRef.Free();
			_instrument = null;
		}

		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null) components.Dispose();
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		/// <summary>
		/// flpLegs starts with lblNoLegsSelected as its only child, which
		/// UpdateNoLegsSelectedVisible depends on. Docked children lay out in reverse order of
		/// addition, so groupBox1, added first, fills whatever space the top and bottom controls
		/// leave.
		/// </summary>
		private void InitializeComponent()
		{
			flpLegs = new FlowLayoutPanel();
			lblNoLegsSelected = new Label();
			btnAddLeg = new Button();
			panel3 = new Panel();
			btnSaveNew = new Button();
			btnCancel = new Button();
			btnSaveClose = new Button();
			var lblName = new Label();
			tableLayoutPanel1 = new TableLayoutPanel();
			txtName = new TextBox();
			var displayDecimalsLabel = new Label();
			nudDisplayDecimals = new NumericUpDown();
			var syntheticAccountLabel = new Label();
			txtSyntheticAccount = new TextBox();
			chkAutoDecimals = new CheckBox();
			var priceModeLabel = new Label();
			cmbPriceMode = new ComboBox();
			tableLayoutPanel2 = new TableLayoutPanel();
			var tlp2e1 = new Label();
			pmx5 = new Label();
			pmx4 = new Label();
			pmx3 = new Label();
			pmx2 = new Label();
			pmx1 = new Label();
			instrumentPicker = new InstrumentPicker();
			GroupBox groupBox1 = new GroupBox();
			panel3.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(nudDisplayDecimals)).BeginInit();
			tableLayoutPanel1.SuspendLayout();
			tableLayoutPanel2.SuspendLayout();
			groupBox1.SuspendLayout();
			flpLegs.SuspendLayout();
			SuspendLayout();
			// 
			// lblName
			// 
			lblName.Anchor = AnchorStyles.Right;
			lblName.AutoSize = true;
			lblName.Location = new Point(62, 3);
			lblName.Margin = new Padding(0, 0, 3, 0);
			lblName.Name = "lblName";
			lblName.Size = new Size(35, 13);
			lblName.TabIndex = 2;
			lblName.Text = "Name";
			// 
			// displayDecimalsLabel
			// 
			displayDecimalsLabel.Anchor = AnchorStyles.Right;
			displayDecimalsLabel.AutoSize = true;
			displayDecimalsLabel.Location = new Point(10, 46);
			displayDecimalsLabel.Name = "displayDecimalsLabel";
			displayDecimalsLabel.Size = new Size(87, 13);
			displayDecimalsLabel.TabIndex = 3;
			displayDecimalsLabel.Text = "Display Decimals";
			// 
			// groupBox1
			// 
			groupBox1.Controls.Add(flpLegs);
			groupBox1.Dock = DockStyle.Fill;
			groupBox1.ForeColor = Color.White;
			groupBox1.Location = new Point(10, 305);
			groupBox1.Name = "groupBox1";
			groupBox1.Size = new Size(564, 256);
			groupBox1.TabIndex = 20;
			groupBox1.TabStop = false;
			groupBox1.Text = "Legs";
			// 
			// flpLegs
			// 
			flpLegs.AutoScroll = true;
			flpLegs.Controls.Add(lblNoLegsSelected);
			flpLegs.Dock = DockStyle.Fill;
			flpLegs.Location = new Point(3, 16);
			flpLegs.Name = "flpLegs";
			flpLegs.Size = new Size(558, 237);
			flpLegs.TabIndex = 19;
			flpLegs.WrapContents = false;
			// 
			// lblNoLegsSelected
			// 
			lblNoLegsSelected.AutoSize = true;
			lblNoLegsSelected.Font = new Font("Microsoft Sans Serif", 14.25f, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			lblNoLegsSelected.Location = new Point(3, 0);
			lblNoLegsSelected.Name = "lblNoLegsSelected";
			lblNoLegsSelected.Size = new Size(398, 48);
			lblNoLegsSelected.TabIndex = 0;
			lblNoLegsSelected.Text = "No Legs Selected.\r\nSelect an instrument above and click Add Leg.";
			lblNoLegsSelected.Visible = false;
			// 
			// syntheticAccountLabel
			// 
			syntheticAccountLabel.Anchor = AnchorStyles.Right;
			syntheticAccountLabel.AutoSize = true;
			syntheticAccountLabel.Location = new Point(3, 67);
			syntheticAccountLabel.Name = "syntheticAccountLabel";
			syntheticAccountLabel.Size = new Size(94, 13);
			syntheticAccountLabel.TabIndex = 5;
			syntheticAccountLabel.Text = "Synthetic Account";
			// 
			// priceModeLabel
			// 
			priceModeLabel.Anchor = AnchorStyles.Right;
			priceModeLabel.AutoSize = true;
			priceModeLabel.Location = new Point(36, 24);
			priceModeLabel.Name = "priceModeLabel";
			priceModeLabel.Size = new Size(61, 13);
			priceModeLabel.TabIndex = 8;
			priceModeLabel.Text = "Price Mode";
			// 
			// tableLayoutPanel2
			// 
			tableLayoutPanel2.AutoSize = true;
			tableLayoutPanel2.ColumnCount = 6;
			tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 20F));
			tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 20F));
			tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 20F));
			tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 20F));
			tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 20F));
			tableLayoutPanel2.Controls.Add(pmx5, 5, 0);
			tableLayoutPanel2.Controls.Add(pmx4, 4, 0);
			tableLayoutPanel2.Controls.Add(pmx3, 3, 0);
			tableLayoutPanel2.Controls.Add(pmx2, 2, 0);
			tableLayoutPanel2.Controls.Add(tlp2e1, 0, 0);
			tableLayoutPanel2.Controls.Add(pmx1, 1, 0);
			tableLayoutPanel2.Dock = DockStyle.Fill;
			tableLayoutPanel2.Location = new Point(229, 20);
			tableLayoutPanel2.Margin = new Padding(0);
			tableLayoutPanel2.Name = "tableLayoutPanel2";
			tableLayoutPanel2.RowCount = 1;
			tableLayoutPanel2.RowStyles.Add(new RowStyle());
			tableLayoutPanel2.Size = new Size(335, 21);
			tableLayoutPanel2.TabIndex = 11;
			// 
			// tlp2e1
			// 
			tlp2e1.AutoSize = true;
			tlp2e1.Dock = DockStyle.Fill;
			tlp2e1.Location = new Point(3, 0);
			tlp2e1.Margin = new Padding(3, 0, 0, 0);
			tlp2e1.Name = "label1";
			tlp2e1.Size = new Size(25, 21);
			tlp2e1.TabIndex = 0;
			tlp2e1.Text = "e.g.";
			tlp2e1.TextAlign = ContentAlignment.MiddleLeft;
			// 
			// pmx5
			// 
			pmx5.AutoSize = true;
			pmx5.BackColor = Color.FromArgb(80, 80, 80);
			pmx5.Dock = DockStyle.Fill;
			pmx5.Location = new Point(272, 0);
			pmx5.Margin = new Padding(0);
			pmx5.Name = "pmx5";
			pmx5.Size = new Size(63, 21);
			pmx5.TabIndex = 5;
			pmx5.Text = "pmx5";
			pmx5.TextAlign = ContentAlignment.MiddleRight;
			// 
			// pmx4
			// 
			pmx4.AutoSize = true;
			pmx4.Dock = DockStyle.Fill;
			pmx4.Location = new Point(211, 0);
			pmx4.Margin = new Padding(0);
			pmx4.Name = "pmx4";
			pmx4.Size = new Size(61, 21);
			pmx4.TabIndex = 4;
			pmx4.Text = "pmx4";
			pmx4.TextAlign = ContentAlignment.MiddleRight;
			// 
			// pmx3
			// 
			pmx3.AutoSize = true;
			pmx3.BackColor = Color.FromArgb(80, 80, 80);
			pmx3.Dock = DockStyle.Fill;
			pmx3.Location = new Point(150, 0);
			pmx3.Margin = new Padding(0);
			pmx3.Name = "pmx3";
			pmx3.Size = new Size(61, 21);
			pmx3.TabIndex = 3;
			pmx3.Text = "pmx3";
			pmx3.TextAlign = ContentAlignment.MiddleRight;
			// 
			// pmx2
			// 
			pmx2.AutoSize = true;
			pmx2.Dock = DockStyle.Fill;
			pmx2.Location = new Point(89, 0);
			pmx2.Margin = new Padding(0);
			pmx2.Name = "pmx2";
			pmx2.Size = new Size(61, 21);
			pmx2.TabIndex = 2;
			pmx2.Text = "pmx2";
			pmx2.TextAlign = ContentAlignment.MiddleRight;
			// 
			// pmx1
			// 
			pmx1.AutoSize = true;
			pmx1.BackColor = Color.FromArgb(80, 80, 80);
			pmx1.Dock = DockStyle.Fill;
			pmx1.Location = new Point(28, 0);
			pmx1.Margin = new Padding(0);
			pmx1.Name = "pmx1";
			pmx1.Size = new Size(61, 21);
			pmx1.TabIndex = 1;
			pmx1.Text = "pmx1";
			pmx1.TextAlign = ContentAlignment.MiddleRight;
			// 
			// txtName
			// 
			txtName.Anchor = AnchorStyles.Left;
			txtName.ForeColor = Color.DarkGray;
			txtName.Location = new Point(100, 0);
			txtName.Margin = new Padding(0);
			txtName.Name = "txtName";
			txtName.Size = new Size(129, 20);
			txtName.TabIndex = 2;
			txtName.Text = "Enter strategy name";
			txtName.Enter += txtName_Enter;
			txtName.Leave += txtName_Leave;
			// 
			// nudDisplayDecimals
			// 
			nudDisplayDecimals.Dock = DockStyle.Fill;
			nudDisplayDecimals.Enabled = false;
			nudDisplayDecimals.Location = new Point(100, 41);
			nudDisplayDecimals.Margin = new Padding(0);
			nudDisplayDecimals.Maximum = new decimal(new int[] {
            32,
            0,
            0,
            0});
			nudDisplayDecimals.Name = "nudDisplayDecimals";
			nudDisplayDecimals.Size = new Size(129, 20);
			nudDisplayDecimals.TabIndex = 4;
			// 
			// txtSyntheticAccount
			// 
			txtSyntheticAccount.Dock = DockStyle.Fill;
			txtSyntheticAccount.Location = new Point(100, 64);
			txtSyntheticAccount.Margin = new Padding(0);
			txtSyntheticAccount.Name = "txtSyntheticAccount";
			txtSyntheticAccount.Size = new Size(129, 20);
			txtSyntheticAccount.TabIndex = 6;
			txtSyntheticAccount.Text = "Spreader";
			// 
			// chkAutoDecimals
			// 
			chkAutoDecimals.AutoSize = true;
			chkAutoDecimals.Checked = true;
			chkAutoDecimals.CheckState = CheckState.Checked;
			chkAutoDecimals.Location = new Point(232, 44);
			chkAutoDecimals.Name = "chkAutoDecimals";
			chkAutoDecimals.Size = new Size(92, 17);
			chkAutoDecimals.TabIndex = 7;
			chkAutoDecimals.Text = "AutoCalculate";
			chkAutoDecimals.UseVisualStyleBackColor = true;
			chkAutoDecimals.CheckedChanged += chkAutoDecimals_CheckedChanged;
			// 
			// cmbPriceMode
			// 
			cmbPriceMode.Dock = DockStyle.Fill;
			cmbPriceMode.DropDownStyle = ComboBoxStyle.DropDownList;
			cmbPriceMode.FormattingEnabled = true;
			cmbPriceMode.Location = new Point(100, 20);
			cmbPriceMode.Margin = new Padding(0);
			cmbPriceMode.Name = "cmbPriceMode";
			cmbPriceMode.Size = new Size(129, 21);
			cmbPriceMode.TabIndex = 9;
			cmbPriceMode.SelectedIndexChanged += cmbPriceMode_SelectedIndexChanged;
			// 
			// tableLayoutPanel1
			// 
			tableLayoutPanel1.AutoSize = true;
			tableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			tableLayoutPanel1.ColumnCount = 3;
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			tableLayoutPanel1.Controls.Add(lblName, 0, 0);
			tableLayoutPanel1.Controls.Add(txtName, 1, 0);
			tableLayoutPanel1.Controls.Add(nudDisplayDecimals, 1, 2);
			tableLayoutPanel1.Controls.Add(syntheticAccountLabel, 0, 3);
			tableLayoutPanel1.Controls.Add(txtSyntheticAccount, 1, 3);
			tableLayoutPanel1.Controls.Add(chkAutoDecimals, 2, 2);
			tableLayoutPanel1.Controls.Add(priceModeLabel, 0, 1);
			tableLayoutPanel1.Controls.Add(displayDecimalsLabel, 0, 2);
			tableLayoutPanel1.Controls.Add(cmbPriceMode, 1, 1);
			tableLayoutPanel1.Controls.Add(tableLayoutPanel2, 2, 1);
			tableLayoutPanel1.Dock = DockStyle.Top;
			tableLayoutPanel1.Location = new Point(10, 10);
			tableLayoutPanel1.Name = "tableLayoutPanel1";
			tableLayoutPanel1.Padding = new Padding(0, 0, 0, 5);
			tableLayoutPanel1.RowCount = 4;
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.Size = new Size(564, 89);
			tableLayoutPanel1.TabIndex = 11;
			// 
			// instrumentPicker
			// 
			instrumentPicker.Dock = DockStyle.Top;
			instrumentPicker.Location = new System.Drawing.Point(10, 99);
			instrumentPicker.Name = "instrumentPicker";
			instrumentPicker.Size = new System.Drawing.Size(564, 182);
			instrumentPicker.TabIndex = 18;
			instrumentPicker.SelectedInstrumentChanged += instrumentPicker_SelectedInstrumentChanged;
			// 
			// btnAddLeg
			// 
			btnAddLeg.BackColor = SystemColors.Control;
			btnAddLeg.Dock = DockStyle.Top;
			btnAddLeg.Enabled = false;
			btnAddLeg.ForeColor = Color.Black;
			btnAddLeg.Image = Resources.arrow_double_black;
			btnAddLeg.Location = new Point(10, 281);
			btnAddLeg.Name = "btnAddLeg";
			btnAddLeg.Size = new Size(564, 24);
			btnAddLeg.TabIndex = 17;
			btnAddLeg.Text = "Add Leg";
			btnAddLeg.UseVisualStyleBackColor = false;
			btnAddLeg.Click += btnAddLeg_Click;
			// 
			// panel3
			// 
			panel3.Controls.Add(btnSaveNew);
			panel3.Controls.Add(btnCancel);
			panel3.Controls.Add(btnSaveClose);
			panel3.Dock = DockStyle.Bottom;
			panel3.Location = new Point(10, 561);
			panel3.Name = "panel3";
			panel3.Padding = new Padding(0, 5, 0, 0);
			panel3.Size = new Size(564, 32);
			panel3.TabIndex = 12;
			// 
			// btnSaveNew
			// 
			btnSaveNew.BackColor = SystemColors.Control;
			btnSaveNew.DialogResult = DialogResult.OK;
			btnSaveNew.Dock = DockStyle.Left;
			btnSaveNew.FlatStyle = FlatStyle.System;
			btnSaveNew.ForeColor = Color.Black;
			btnSaveNew.Location = new Point(125, 5);
			btnSaveNew.Name = "btnSaveNew";
			btnSaveNew.Size = new Size(125, 27);
			btnSaveNew.TabIndex = 7;
			btnSaveNew.Text = "Save && New";
			btnSaveNew.UseVisualStyleBackColor = false;
			btnSaveNew.Click += btnSaveNew_Click;
			// 
			// btnCancel
			// 
			btnCancel.BackColor = SystemColors.Control;
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.Dock = DockStyle.Right;
			btnCancel.FlatStyle = FlatStyle.System;
			btnCancel.ForeColor = Color.Black;
			btnCancel.Location = new Point(439, 5);
			btnCancel.Name = "btnCancel";
			btnCancel.Size = new Size(125, 27);
			btnCancel.TabIndex = 6;
			btnCancel.Text = "Cancel";
			btnCancel.UseVisualStyleBackColor = false;
			btnCancel.Click += btnCancel_Click;
			// 
			// btnSaveClose
			// 
			btnSaveClose.BackColor = SystemColors.Control;
			btnSaveClose.DialogResult = DialogResult.OK;
			btnSaveClose.Dock = DockStyle.Left;
			btnSaveClose.FlatStyle = FlatStyle.System;
			btnSaveClose.ForeColor = Color.Black;
			btnSaveClose.Location = new Point(0, 5);
			btnSaveClose.Name = "btnSaveClose";
			btnSaveClose.Size = new Size(125, 27);
			btnSaveClose.TabIndex = 5;
			btnSaveClose.Text = "Save && Close";
			btnSaveClose.UseVisualStyleBackColor = false;
			btnSaveClose.Click += btnSaveClose_Click;
			// 
			// SpreadStrategyForm
			// 
			AutoScaleDimensions = new SizeF(6F, 13F);
			AutoScaleMode = AutoScaleMode.Font;
			BackColor = Color.FromArgb(50, 50, 50);
			ClientSize = new Size(584, 603);
			Controls.Add(groupBox1);
			Controls.Add(btnAddLeg);
			Controls.Add(instrumentPicker);
			Controls.Add(panel3);
			Controls.Add(tableLayoutPanel1);
			ForeColor = Color.White;
			Name = "SpreadStrategyForm";
			Padding = new Padding(10);
			Text = "Spread Builder";
			panel3.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(nudDisplayDecimals)).EndInit();
			tableLayoutPanel1.ResumeLayout(false);
			tableLayoutPanel1.PerformLayout();
			tableLayoutPanel2.ResumeLayout(false);
			tableLayoutPanel2.PerformLayout();
			groupBox1.ResumeLayout(false);
			flpLegs.ResumeLayout(false);
			flpLegs.PerformLayout();
			ResumeLayout(false);
			PerformLayout();
		}

		#endregion

		private IContainer components;
		private TextBox txtName;
		private Button btnCancel;
		private Button btnSaveClose;
		private Panel panel3;
		private TableLayoutPanel tableLayoutPanel1;
		private InstrumentPicker instrumentPicker;
		private Button btnAddLeg;
		private FlowLayoutPanel flpLegs;
		private NumericUpDown nudDisplayDecimals;
		private Label lblNoLegsSelected;
		private TextBox txtSyntheticAccount;
		private CheckBox chkAutoDecimals;
		private Button btnSaveNew;
		private ComboBox cmbPriceMode;
		private TableLayoutPanel tableLayoutPanel2;
		/// <summary>
		/// pmx1 to pmx5 display PriceMode.Examples Item1 to Item5.
		/// </summary>
		private Label pmx5;
		private Label pmx4;
		private Label pmx3;
		private Label pmx2;
		private Label pmx1;
	}
}
