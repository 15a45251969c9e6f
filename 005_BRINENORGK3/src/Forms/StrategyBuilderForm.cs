/*
 * Lets the user build a new formula strategy or edit a copy of an existing one, with one order box
 * per order stacked in the orders table. The constructor picks the case: the default one asks the
 * strategy manager for a fresh FormulaStrategy, while the copy constructor copies the given
 * strategy, builds a box for each of its orders and event orders, and then detaches the orders
 * from the copy. The constant-value and rate boxes push their parsed values into the strategy's
 * parser variables and refresh every box's labels. On save, every box is turned back into an
 * order; the orders and the form's settings are written into the copy only if every box produced
 * one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Forms
{
	[System.Security.SuppressUnmanagedCodeSecurity]
	internal partial class StrategyBuilderForm : Form, IStrategyForm
	{
		/// <summary>
		/// Mean Gregorian year length in days; InvDaysPerYear is its reciprocal, about 0.0027379.
		/// </summary>
		private const double DaysPerYear = 365.2425;
		private const double InvDaysPerYear = 1 / DaysPerYear;

		/// <summary>
		/// Holds every live order box, both RegularOrderBox and EventOrderBox, in the order they
		/// were added; the typed views below filter it.
		/// </summary>
		private readonly List<Control> _orderBoxes;
		private readonly FormulaStrategy _formulaStrategy;

		// Used to store the color of the Name textbox text
		private Color _emptyNameColor;

		/// <summary>
		/// Last successfully parsed values; a text box that fails to parse leaves them unchanged.
		/// </summary>
		private double _cv1;
		private double _cv2;
		private double _rate;

		public FormulaStrategy Strategy { get { return _formulaStrategy; } }
		StrategyBase IStrategyForm.Strategy { get { return _formulaStrategy; } }
		/// <summary>
		/// Set only by the copy constructor, so it stays null for a brand-new strategy.
		/// </summary>
		public StrategyBase OriginalStrategy { get; private set; }

		public double CV1
		{
			get { return _cv1; }
			set
			{
				_cv1 = value;
				// The parser variable is updated before the labels refresh, so boxes that evaluate
				// formulas see the new value.
				_formulaStrategy.GKParser.Variables.CV1.Value = _cv1;
				UpdateAllUILabels();
			}
		}

		public double CV2
		{
			get { return _cv2; }
			set
			{
				_cv2 = value;
				_formulaStrategy.GKParser.Variables.CV2.Value = _cv2;
				UpdateAllUILabels();
			}
		}

		public double Rate
		{
			get { return _rate; }
			set
			{
				_rate = value;
				_formulaStrategy.GKParser.Variables.Rate.Value = _rate;
				UpdateAllUILabels();
			}
		}

		private IEnumerable<RegularOrderBox> RegularOrderBoxes
		{
			get { return _orderBoxes.OfType<RegularOrderBox>(); }
		}

		private IEnumerable<EventOrderBox> EventOrderBoxes
		{
			get { return _orderBoxes.OfType<EventOrderBox>(); }
		}

		public void SetReadOnly()
		{
			// Editable controls are disabled so their values stay visible, while the add, remove
			// and picker controls are hidden outright.
			var editableControls = new Control[] { txtName, cmbAccount, tbConstantValue1, tbConstantValue2, tbRiskFreeRate, selectedInstrumentsPanel };
			var hidableControls = new Control[] { btnSave, btnAddOrder, cmbAddOrderType, btnSetPrimary, btnAddReference, btnRemove, instrumentPicker };

			btnCancel.Text = "Close";

			foreach (var ctrl in editableControls)
				ctrl.Enabled = false;

			foreach (var ctrl in hidableControls)
				ctrl.Visible = false;

			foreach (var orderBox in _orderBoxes)
			{
				var rorderBox = orderBox as RegularOrderBox;
				
				// Any box that is not a RegularOrderBox is assumed to be an EventOrderBox.
				if (rorderBox == null)
				{
					var eorderBox = orderBox as EventOrderBox;
					eorderBox.SetReadOnly();
				}
				else
				{
					rorderBox.SetReadOnly();
				}
			}
		}

		#region Constructors
		// Default operation for construction
		public StrategyBuilderForm()
		{
			InitializeComponent();
			cmbAddOrderType.SelectedIndex = 0;
			_orderBoxes = new List<Control>();
			// A new strategy starts with no orders, so no boxes are created; DisposeStrategy is
			// true, so closing the form disposes it unless a caller clears the flag.
			_formulaStrategy = Program.StrategyManager.Create<FormulaStrategy>();
			selectedInstrumentsPanel.InstrumentList = _formulaStrategy.Instruments;
			DisposeStrategy = true;
		}

		// Copy constructor
		public StrategyBuilderForm(FormulaStrategy strategy)
		{
			InitializeComponent();
			cmbAddOrderType.SelectedIndex = 0;
			tcOptionsFormula.SelectedTab = tpOrders;
			_orderBoxes = new List<Control>();

			// The form edits a copy, so cancelling leaves the caller's strategy untouched.
			_formulaStrategy = (FormulaStrategy)strategy.Copy();

			// Initialize editboxes
			tbConstantValue1.Text = strategy.CV1.ToString();
			tbConstantValue2.Text = strategy.CV2.ToString();
			// Rate is stored as a fraction and shown as a percent; setting Text fires the
			// TextChanged handler, so 0.05 is shown as "5" and parsed back to Rate 0.05.
			tbRiskFreeRate.Text = (strategy.Rate * 100.0).ToString();

			// Add the edit forms for the current orders to the form
			IInstrument testInstrument = _formulaStrategy.Instruments.Primary;

			// With no primary instrument there is no account provider, so the account list is left
			// empty.
			if (testInstrument != null)
			{
				cmbAccount.AccountProvider = testInstrument.AccountProvider;
				cmbAccount.SelectedAccount = _formulaStrategy.DefaultAccount;
			}

			// The combo box is still at index 0 ("Option") here, so every regular box built from
			// an existing order gets positionBased true.
			foreach (var order in strategy.Orders)
				AddRegularOrderBox(order);

			foreach (var eventOrder in strategy.EventOrders)
				AddEventOrderBox(eventOrder);

			// Orders are detached from the copy because save re-adds them from the boxes; keeping
			// them would duplicate each order.
			_formulaStrategy.DetachOrders();

			selectedInstrumentsPanel.InstrumentList = _formulaStrategy.Instruments;

			// Get the GUI references
			OriginalStrategy = strategy;
			txtName.Text = _formulaStrategy.Name;
			txtName.ForeColor = Color.Black;
			// The primary and each reference are marked consumed in the picker, so they reflect
			// the instruments already in the strategy.
			instrumentPicker.ConsumeItem(_formulaStrategy.Instruments.Primary);

			foreach (IInstrument instrument in _formulaStrategy.Instruments.References)
				instrumentPicker.ConsumeItem(instrument);
				
			instrumentPicker.Refresh();

			DisposeStrategy = true;
		}
		#endregion

		#region Order Boxes

		private void AddRegularOrderBox(FormulaOrder order = null)
		{
			// The order type comes from the combo box text; null falls back to "Option".
			const string DefaultOrderType = "Option";
			var orderType = cmbAddOrderType.Text;
			if (orderType == null)
				orderType = DefaultOrderType;

			bool positionBased;

			switch (orderType)
			{
				case "Option":
					positionBased = true;
					break;

				case "Formula":
					positionBased = false;
					break;

				default:
					// Any other text, including "Event", ends up here, and because the default
					// type is "Option" this yields true.
					positionBased = DefaultOrderType == "Option";
					break;
			}

			// Create the order box
			var box = new RegularOrderBox(_formulaStrategy.Instruments, _formulaStrategy.GKParser, cmbAccount.SelectedAccount, order, positionBased);

			// Add it to the layout
			int row = tblOrderBoxes.RowCount++; // Get the current layout row from the layout table, and increase it
			// The designer leaves RowCount at 1, so the first box goes into row 1 and RowCount
			// becomes 2; each box gets an auto-sized row.
			tblOrderBoxes.RowStyles.Add(new RowStyle(SizeType.AutoSize));
			box.RemoveClicked += OrderBox_RemoveClicked;
			tblOrderBoxes.Controls.Add(box, 0, row);
			_orderBoxes.Add(box);
		}

		private void AddEventOrderBox(FormulaEventOrder order = null)
		{
			// Create the order box
            var box = new EventOrderBox(_formulaStrategy.Instruments, _formulaStrategy.GKParser, cmbAccount.SelectedAccount, order);

			// Add it to the layout
			var row = tblOrderBoxes.RowCount++; // Get the current layout row from the layout table, and increase it
			tblOrderBoxes.RowStyles.Add(new RowStyle(SizeType.AutoSize));
			box.RemoveClicked += OrderBox_RemoveClicked;
			tblOrderBoxes.Controls.Add(box, 0, row);
			_orderBoxes.Add(box);
		}
		#endregion

		private void btnAddOrder_Click(object sender, EventArgs e)
		{
			// Orders need a primary instrument, so the button does nothing until one is set.
			if (_formulaStrategy.Instruments.Primary == null)
				return;

			if (cmbAddOrderType.Text == "Event")
				AddEventOrderBox();
			else
				AddRegularOrderBox();
		}

		private void OrderBox_RemoveClicked(object sender, EventArgs e)
		{
			var orderBox = (Control)sender;
			// Remove the orderbox from the stackpanel
			tblOrderBoxes.Controls.Remove(orderBox);
			// Removing the box from the list as well keeps save and the label refresh from seeing
			// a deleted box.
			_orderBoxes.Remove(orderBox);
		}

		private void btnSave_Click(object sender, EventArgs e)
		{
			#region Form Validation
			// Saving is blocked while any box has a non-null FormulaEntry, while child validation
			// fails, or when no regular box is enabled; DialogResult None stops the OK button from
			// closing the dialog.
			if (RegularOrderBoxes.Any(x => x.FormulaEntry != null) ||
				EventOrderBoxes.Any(x => x.FormulaEntry != null) ||
				!ValidateChildren(ValidationConstraints.None) ||
				!RegularOrderBoxes.Any(orderBox => orderBox.OrderEnabled))
			{
				DialogResult = DialogResult.None;
				return;
			}
			#endregion

			// Loop through the order boxes and transform them back into orders
			var pendingAdds = new List<Action>();
			foreach (var box in RegularOrderBoxes)
			{
				var order = box.GetOrder();

				if (order == null)
				{
					DialogResult = DialogResult.None;
					return;
				}

				pendingAdds.Add(() => _formulaStrategy.AddOrder(order));
			}

			foreach (var box in EventOrderBoxes)
			{
				var order = box.GetOrder();

				if (order == null)
				{
					DialogResult = DialogResult.None;
					return;
				}

				pendingAdds.Add(() => _formulaStrategy.AddEventOrder(order));
			}

			foreach (var add in pendingAdds)
				add();

			// Set the strategy's name
			_formulaStrategy.Name = txtName.Text;
			_formulaStrategy.CV1 = CV1;
			_formulaStrategy.CV2 = CV2;
			_formulaStrategy.Rate = Rate;
			_formulaStrategy.DefaultAccount = cmbAccount.SelectedAccount;
			_formulaStrategy.UpdateUIOrders();

			// Closing is posted with BeginInvoke so it runs after the click handler has returned.
			BeginInvoke(new Action(Close));
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			// Clean up
			_formulaStrategy.Dispose();
			BeginInvoke(new Action(Close));
		}

		private void btnSetPrimary_Click(object sender, EventArgs e)
		{
			if (instrumentPicker.SelectedInstrument == null) return;

			var oldInstrument = _formulaStrategy.Instruments.Primary;
			var instrument = instrumentPicker.SelectedInstrument;

			// Choosing the current primary again does nothing.
			if (oldInstrument == instrument)
				return;

			if (oldInstrument != null)
			{
				// The old primary goes back to the picker and stops notifying this form about its
				// expiry.
				instrumentPicker.UnconsumeItem(oldInstrument);
				((INotifyPropertyChanged)oldInstrument).PropertyChanged -= Primary_PropertyChanged;
			}

			_formulaStrategy.Instruments.Primary = instrument;
			instrumentPicker.ConsumeItem();

			cmbAccount.AccountProvider = instrument != null ? instrument.AccountProvider : null;

			// An expiry of DateTime.MinValue is treated as not yet known; the form then listens
			// for the instrument's later Expiry change instead of setting the date now.
			if (instrument.Expiry != DateTime.MinValue)
				dtpExpiry.Value = instrument.Expiry;
			else
				((INotifyPropertyChanged)instrument).PropertyChanged += Primary_PropertyChanged;

			// YearsToExpiry uses the picker's current date, which may still be the earlier value
			// when the expiry is not yet known.
			_formulaStrategy.GKParser.Variables.YearsToExpiry.Value = MathUtil.CalculateYearsToDate(dtpExpiry.Value);

			selectedInstrumentsPanel.SetPrimary(instrument);
		}

		private void Primary_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Only changes raised off the UI thread are handled; they are marshalled to the UI
			// thread, and the handler unsubscribes after the first Expiry update.
			if (e.PropertyName == "Expiry" && InvokeRequired)
			{
				BeginInvoke(new Action(() =>
				{
					var instrument = (Instrument)sender;
					dtpExpiry.Value = instrument.Expiry;
					instrument.PropertyChanged -= Primary_PropertyChanged;
				}));
			}
		}

		private void btnAddReference_Click(object sender, EventArgs e)
		{
			if (instrumentPicker.SelectedInstrument == null)
				return;

			// A reference is added only when an instrument is selected, it is not already a
			// reference, a primary exists, and it is not the primary.
			if (_formulaStrategy.Instruments.References.Contains(instrumentPicker.SelectedInstrument))
				return;

			if (_formulaStrategy.Instruments.Primary == null)
				return;

			if (instrumentPicker.SelectedInstrument == _formulaStrategy.Instruments.Primary)
				return;

			_formulaStrategy.Instruments.References.Add(instrumentPicker.SelectedInstrument);
			instrumentPicker.ConsumeItem();
			selectedInstrumentsPanel.AddSelected(instrumentPicker.SelectedInstrument);

			// The set of referenced instruments changed, so each box re-parses its formulas
			// against it.
			InvalidateAllFormulas();
		}

		private void btnRemove_Click(object sender, EventArgs e)
		{
			// The primary cannot be removed here; only references can.
			if (selectedInstrumentsPanel.SelectedInstrument == null || selectedInstrumentsPanel.SelectedInstrument == _formulaStrategy.Instruments.Primary)
				return;

			_formulaStrategy.Instruments.References.Remove(selectedInstrumentsPanel.SelectedInstrument);
			instrumentPicker.UnconsumeItem(selectedInstrumentsPanel.SelectedInstrument);
			selectedInstrumentsPanel.RemoveSelected(selectedInstrumentsPanel.SelectedInstrument);

			InvalidateAllFormulas();
		}

		// Re-parse all of the formulas for each order box
		private void InvalidateAllFormulas()
		{
			foreach (var box in RegularOrderBoxes)
				box.InvalidateFormulas();

			foreach (var box in EventOrderBoxes)
				box.InvalidateFormulas();
		}

		private void txtName_Enter(object sender, EventArgs e)
		{
			// 0, 0, 0 is the default black color
			if (txtName.ForeColor != Color.Black)
			{
				// Its the default text
				txtName.Text = "";
				txtName.ForeColor = Color.Black;
			}
		}

		private void txtName_Leave(object sender, EventArgs e)
		{
			if (txtName.Text == "")
			{
				txtName.Text = "Enter strategy name";
				// Restores the placeholder with the color captured on load.
				txtName.ForeColor = _emptyNameColor;
			}
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			// Captured on load, after the constructor has set the name box's color.
			_emptyNameColor = txtName.ForeColor;
		}

		private void tbConstantValue1_TextChanged(object sender, EventArgs e)
		{
			// double.TryParse uses the current culture; invalid text turns the box red and leaves
			// CV1 at its last valid value.
			if (!double.TryParse(tbConstantValue1.Text, out var res))
			{
				tbConstantValue1.ForeColor = Color.White;
				tbConstantValue1.BackColor = Color.Red;
			}
			else
			{
				tbConstantValue1.ForeColor = Color.Black;
				tbConstantValue1.BackColor = Color.White;
				CV1 = res;
			}
		}

		private void tbConstantValue2_TextChanged(object sender, EventArgs e)
		{
			if (!double.TryParse(tbConstantValue2.Text, out var res))
			{
				tbConstantValue2.ForeColor = Color.White;
				tbConstantValue2.BackColor = Color.Red;
			}
			else
			{
				tbConstantValue2.ForeColor = Color.Black;
				tbConstantValue2.BackColor = Color.White;
				CV2 = res;
			}
		}

		private void tbRiskFreeRate_TextChanged(object sender, EventArgs e)
		{
			if (!double.TryParse(tbRiskFreeRate.Text, out var res))
			{
				tbRiskFreeRate.ForeColor = Color.White;
				tbRiskFreeRate.BackColor = Color.Red;
			}
			else
			{
				tbRiskFreeRate.ForeColor = Color.Black;
				tbRiskFreeRate.BackColor = Color.White;
				// The box holds a percent, so "5" becomes a Rate of 0.05.
				Rate = res * 0.01;
			}
		}

		private void dtpExpiry_ValueChanged(object sender, EventArgs e)
		{
			// Recomputed on each date change so formulas using YearsToExpiry follow the picker.
			_formulaStrategy.GKParser.Variables.YearsToExpiry.Value = MathUtil.CalculateYearsToDate(dtpExpiry.Value);
		}

		private void UpdateAllUILabels()
		{
			foreach (var box in RegularOrderBoxes)
				box.UpdateUILabels();

			foreach (var box in EventOrderBoxes)
				box.UpdateUILabels();
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			base.OnFormClosed(e);
			// Both constructors set this flag, so the strategy is disposed on close unless a
			// caller clears it first.
			if (DisposeStrategy)
				_formulaStrategy.Dispose();
		}

		private void cmbAccount_SelectedIndexChanged(object sender, EventArgs e)
		{
			var account = cmbAccount.SelectedAccount;

			// Only event order boxes follow the default account; regular boxes received the
			// account once, when they were created.
			foreach (var box in EventOrderBoxes)
				box.PrimaryDefaultAccount = account;
		}

		// When the builder form closes, dispose of the strategy (if check is true)?
		public bool DisposeStrategy { get; set; }

		/// <summary>
		/// The IStrategyForm members forward to the form's own Show, DialogResult and FormClosing.
		/// </summary>
		void IStrategyForm.Show()
		{
			base.Show();
		}

		DialogResult IStrategyForm.DialogResult
		{
			get { return DialogResult; }
		}

		event FormClosingEventHandler IStrategyForm.FormClosing
		{
			add { FormClosing += value; }
			remove { FormClosing -= value; }
		}
	}
}
