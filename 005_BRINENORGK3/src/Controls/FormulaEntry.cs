/*
 * Lets the user edit one formula in a titled panel, pick a saved formula, preview its value and
 * accept or cancel. The constructor sets the title, hands the parser to the formula box and loads
 * the starting text. Load fills the drop-down from the shared saved-formula list and subscribes to
 * its changes; Dispose unsubscribes. Calculate and OK both parse the box's text; OK then stores it
 * in Formula and raises Accepted, and Cancel raises Canceled, after which each disposes the
 * control.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using BRINENOR.GK3.Enumeration;

#endregion

namespace BRINENOR.GK3.Controls
{
	[SuppressUnmanagedCodeSecurity]
	public partial class FormulaEntry : UserControl
	{
		/// <summary>
		/// Holds the delegate from the last successful or failed parse; null after an invalid
		/// formula.
		/// </summary>
		Func<double> _formulaFunction = null;
		private readonly double _volatility;
		private string _selectedFormulaName;
		
		public GKParser GKParser { get; private set; }
		public FormulaEditType Type { get; private set; }
		public string Formula { get; private set; }

		private BindingList<FormulaManager.FormulaPair> Formulae
		{
			get { return Program.FormulaManager.Formulae; }
		}
		
		public event EventHandler Canceled;
		public event EventHandler Accepted;

		private void OnCanceled(EventArgs e)
		{
			var handler = Canceled;
			if (handler!=null)handler(this,e);
		}

		private void OnAccepted(EventArgs e)
		{
			var handler = Accepted;
			if (handler != null) handler(this, e);
		}

		public FormulaEntry(FormulaEditType type, string text, GKParser gkParser, double volatility)
		{
			this.InitializeComponent();

			this.Type = type;

			string title;
			if (type.IsDefined())
			{
				// Puts a space before each capital that follows some character and precedes a
				// lowercase letter, so IsActive gives "Enter Is Active Formula".
				Regex r = new Regex(@"(?<=.)[A-Z](?=[a-z])");
				string omfgrename = r.Replace(type.ToString(), m => ' ' + m.Captures[0].Value);
				title = "Enter "+omfgrename +" Formula";
			}
			else
			{
				title = "Enter Formula";
			} 
			this.lblMessage.Text =  title;

			this.Type = type;

			this.GKParser = gkParser;
			this._volatility = volatility;

			this.txtFormulaBox.ParserProvider = this.GKParser;
			this.txtFormulaBox.Text = text;
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			if (this.DesignMode) return;

			txtFormulaBox.Focus();
			ResetFormulaList();
			// Shows "NaN" until Calculate is first pressed.
			lblCalculateResult.Text = double.NaN.ToString(CultureInfo.InvariantCulture);

			Formulae.ListChanged += this.Formulae_ListChanged;
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (this.components != null) this.components.Dispose();
				// Detaches from the shared list so it no longer keeps this disposed control
				// referenced.
				Formulae.ListChanged -= this.Formulae_ListChanged;
			}

			base.Dispose(disposing);
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			OnCanceled(EventArgs.Empty);
			// Canceled handlers run while the control is still alive, before it is disposed.
			this.Dispose();
		}

		private void btnOk_Click(object sender, EventArgs e)
		{
			GKParser.Variables.ForceUpdate();
			this._formulaFunction = this.GKParser.Parser.Parse(txtFormulaBox.Text);
			// A null result from Parse is treated as an invalid formula; the control stays open.
			if (this._formulaFunction == null)
			{
				lblCalculateResult.Text = "INVALID FORMULA";
				return;
			}

			// Formula is only set on a valid parse, so Accepted handlers can read it.
			Formula = txtFormulaBox.Text;
			OnAccepted(EventArgs.Empty);
			this.Dispose();
		}

		private void btnCalculate_Click(object sender, EventArgs e)
		{
			GKParser.Variables.ForceUpdate();
			this._formulaFunction = this.GKParser.Parser.Parse(txtFormulaBox.Text);
			if (this._formulaFunction == null)
			{
				this.lblCalculateResult.Text = "INVALID FORMULA";
				return;
			}

			// Volatility is set before the delegate runs so the evaluation uses this control's
			// value.
			this.GKParser.Variables.Volatility.Value = this._volatility;

			var value =  this._formulaFunction();
			// Results are floored except for Midpoint and IsActive; 12.7 shows as 12, and -1.5 as
			// -2.
			if (this.Type != FormulaEditType.Midpoint && this.Type != FormulaEditType.IsActive)
				value = Math.Floor(value);

			this.lblCalculateResult.Text = value.ToString(CultureInfo.InvariantCulture);
		}

		private void ResetFormulaList()
		{
			var selectedOption = String.Format("Selected Formula: {0}", _selectedFormulaName ?? "N/A");
			// The "Selected Formula" label is passed to ConcatSingleBefore along with the saved
			// names.
			this.cmbSavedFormulas.DataSource = Formulae.Select(x => x.Name).ConcatSingleBefore(selectedOption).ToList(Formulae.Count + 1);
		}

		private void Formulae_ListChanged(object sender, ListChangedEventArgs e)
		{
			switch (e.ListChangedType)
			{
				case ListChangedType.ItemChanged:
					if (Formulae[e.NewIndex].Name == _selectedFormulaName)
					{
						_selectedFormulaName = null;
					}
					break;
				case ListChangedType.Reset:
				case ListChangedType.ItemDeleted:
				case ListChangedType.ItemMoved:
					if (!Formulae.Any(x => x.Name == _selectedFormulaName)) _selectedFormulaName = null;
					break;
			}
			ResetFormulaList();
		}

		private void cmbSavedFormulas_SelectionChangeCommitted(object sender, EventArgs e)
		{
			_selectedFormulaName = (string)this.cmbSavedFormulas.SelectedItem;
			// Choosing the label entry matches no saved name, so nothing is loaded.
			if (_selectedFormulaName == null) return;
			var pair = Formulae.FirstOrDefault(x => x.Name == _selectedFormulaName);
			if (pair != null)
			{
				this.txtFormulaBox.Text = pair.Formula;
				ResetFormulaList();
			}
		}

		private void txtFormulaBox_TextChanged(object sender, EventArgs e)
		{
			// Only acts while the drop-down shows index 0; it then clears the remembered name and
			// rebuilds the list.
			if (this.cmbSavedFormulas.SelectedIndex != 0) return;
			_selectedFormulaName = null;
			ResetFormulaList();
		}
	}
}
