/*
 * Dialog that edits a filter formula, checks it with the box's parser on OK and passes valid text
 * to the owning instrument list form. A combo box lists the shared saved formulas under a header
 * entry that names the currently chosen one, and picking an entry loads its formula into the box.
 * Changes to the shared list, and edits typed while the header is showing, clear the chosen name
 * once it no longer applies and rebuild the combo list.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

using BRINENOR.FormulaMasterUtil;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Controls;

#region --- Resharper ---
// ReSharper disable LocalizableElement
// ReSharper disable DoNotCallOverridableMethodsInConstructor
#endregion

namespace BRINENOR.GK3.Forms {
	internal partial class FormulaEntryForm : Form {
		#region --- Construction ---
		/// <summary>
		/// Assigning the text here fires TextChanged while the combo list is still empty, so that
		/// handler returns without rebuilding anything.
		/// </summary>
		public FormulaEntryForm(InstrumentListForm owner, IModule variables, string text) {
			InitializeComponent();
			_owner = owner;
			txtFormulaBox.ParserProvider = new FilterParserProvider(variables);
			txtFormulaBox.Text = text;
		}
		#endregion
		#region --- Data ---
		private BindingList<FormulaManager.FormulaPair> Formulae {
			get {
				// ReSharper disable once InconsistentNaming
				return Program.FormulaManager.Formulae;
			}
		}
		#endregion
		#region --- Methods ---
		private void btnOk_Click(object sender, EventArgs e) {
			// A null parse result counts as invalid, and the dialog stays open with the text
			// unchanged; only a formula that parses reaches the owner's FilterFormula.
			if(this.txtFormulaBox.ParserProvider.Parser.Parse(this.txtFormulaBox.Text) == null) {
				MessageBox.Show(this, "Invalid Formula");
			}
			else {
				this._owner.FilterFormula = this.txtFormulaBox.Text;
				this.Close();
			}
		}

		private void btnCancel_Click(object sender, EventArgs e) { Close(); }
		private void FormulaEntryForm_FormClosed(object sender, FormClosedEventArgs e) {
			Formulae.ListChanged -= Formulae_ListChanged;
			txtFormulaBox.ParserProvider.DisposeIfDisposable();
		}

		private void FormulaEntryForm_Load(object sender, EventArgs e) {
			if(this.DesignMode) {
				return;
			}
			txtFormulaBox.Focus();
			ResetFormulaList();
			Formulae.ListChanged += Formulae_ListChanged;
		}

		private void ResetFormulaList() {
			// Index 0 of the combo is this header, e.g. "Selected Formula: N/A" when nothing is
			// chosen, and the saved formula names follow it, hence the capacity of Count + 1.
			var sfMsg = String.Format("Selected Formula: {0}", _selectedFormulaName ?? "N/A");
			cmbSavedFormulas.DataSource = Formulae.Select(x => x.Name).ConcatSingleBefore(sfMsg).ToList(Formulae.Count + 1);
		}

		/// <summary>
		/// An edit to the chosen formula clears the choice, while removals, moves and resets clear
		/// it only when no formula of that name remains; every change rebuilds the list.
		/// </summary>
		private void Formulae_ListChanged(object sender, ListChangedEventArgs e) {
			switch(e.ListChangedType) {
			case ListChangedType.ItemChanged:
				if(Formulae[e.NewIndex].Name == _selectedFormulaName) {
					_selectedFormulaName = null;
				}
				break;
			case ListChangedType.Reset:
			case ListChangedType.ItemDeleted:
			case ListChangedType.ItemMoved:
				if(!Formulae.Any(x => x.Name == _selectedFormulaName)) {
					_selectedFormulaName = null;
				}
				break;
			}
			ResetFormulaList();
		}

		private void cmbSavedFormulas_SelectionChangeCommitted(object sender, EventArgs e) {
			_selectedFormulaName = (string)cmbSavedFormulas.SelectedItem;
			if(_selectedFormulaName == null) { return; }
			var fp = Formulae.FirstOrDefault(x => x.Name == _selectedFormulaName);
			if(fp != null) {
				txtFormulaBox.Text = fp.Formula;
				ResetFormulaList();
			}
		}
		#endregion
		#region --- Event Handlers ---

		private void txtFormulaBox_TextChanged(object sender, EventArgs e) {
			// Only edits made while the header (index 0) is shown clear the choice; loading a
			// picked formula fires this with the picked index, so it is ignored.
			if(cmbSavedFormulas.SelectedIndex != 0) { return; }
			_selectedFormulaName = null;
			ResetFormulaList();
		}
		#endregion
	}
}
