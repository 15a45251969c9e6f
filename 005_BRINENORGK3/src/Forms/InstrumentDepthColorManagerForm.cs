/*
 * Lets the user recolor an instrument depth control through a sample layout. The constructor
 * copies the control's colors onto panels and labels, a click on a sample selects it and records
 * whether its back or fore color is meant, and Edit Color applies a color picked in a shared
 * ColorDialog. The three ask and three bid highlight panels mirror each other through
 * BackColorChanged handlers. Nothing reaches the depth control until Save Changes calls SetColors;
 * the apply-to-all button does the same and then hands the control to the window manager.
 */
using System;
using System.Windows.Forms;

using BRINENOR.GK3.Controls;

#region --- Resharper ---
// ReSharper disable LocalizableElement
#endregion

namespace BRINENOR.GK3.Forms {
	internal partial class InstrumentDepthColorManagerForm : Form {
		/// <summary>
		/// Static, so one dialog serves every instance and keeps its last color between openings.
		/// </summary>
		private static readonly ColorDialog _colorDialog = new ColorDialog();
		private InstrumentDepthForm _form;
		private InstrumentDepthControl _idc;
		private Control _selectedControl;

		public InstrumentDepthColorManagerForm(InstrumentDepthControl idc, InstrumentDepthForm form) {
			InitializeComponent();
			this.pnlBuy.BackColor = idc.BuyColumnBackColor;
			this.pnlSell.BackColor = idc.SellColumnBackColor;
			this.pnlPrice.BackColor = idc.PriceColumnBackColor;
			lblPrice.ForeColor = idc.PriceColumnForeColor;
			this.pnlAsk1.BackColor = idc.SellHighlightBackColor;
			this.pnlAsk2.BackColor = idc.SellHighlightBackColor;
			this.pnlAsk3.BackColor = idc.SellHighlightBackColor;
			this.pnlBid1.BackColor = idc.BuyHighlightBackColor;
			this.pnlBid2.BackColor = idc.BuyHighlightBackColor;
			this.pnlBid3.BackColor = idc.BuyHighlightBackColor;
			lblAskFore.ForeColor = idc.SellHighlightForeColor;
			lblBidFore.ForeColor = idc.BuyHighlightForeColor;
			_form = form;
			_idc = idc;
		}

		/// <summary>
		/// Set to "back" or "fore" by each click handler right after the selection; btnEdit_Click
		/// tests only for "back", so any other value edits the fore color.
		/// </summary>
		private string _backFore;

		/// <summary>
		/// Setting stores the control first, then labels btnEdit for it and enables the button; a
		/// name outside the list keeps the control but leaves the button text and state untouched.
		/// </summary>
		private Control SelectedControl {
			get { return _selectedControl; }
			set {
				_selectedControl = value;
				switch(_selectedControl.Name) {
				case "pnlBuy":
					this.btnEdit.Text = "Edit Color for Buy Column Back Color";
					break;
				case "pnlSell":
					this.btnEdit.Text = "Edit Color for Sell Column Back Color";
					break;
				case "pnlPrice":
					this.btnEdit.Text = "Edit Color for Price Column Back Color";
					break;
				case "lblPrice":
					this.btnEdit.Text = "Edit Color for Price Column Fore Color";
					break;
				case "pnlAsk1":
				case "pnlAsk2":
				case "pnlAsk3":
					this.btnEdit.Text = "Edit Color for Ask Highlight Back Color";
					break;
				case "pnlBid1":
				case "pnlBid2":
				case "pnlBid3":
					this.btnEdit.Text = "Edit Color for Bid Highlight Back Color";
					break;
				case "lblAskFore":
					this.btnEdit.Text = "Edit Color for Ask Highlight Fore Color";
					break;
				case "lblBidFore":
					this.btnEdit.Text = "Edit Color for Bid Highlight Fore Color";
					break;
				default:
					return;
				}
				this.btnEdit.Enabled = true;
			}
		}

		private void pnlBuy_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlBuy;
			_backFore = "back";
		}

		private void pnlPrice_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlPrice;
			_backFore = "back";
		}

		private void pnlSell_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlSell;
			_backFore = "back";
		}

		private void lblPrice_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = lblPrice;
			_backFore = "fore";
		}

		/// <summary>
		/// The designer wires this handler to lblBidFore's click and lblBidFore_MouseClick to
		/// lblAskFore's, so each label still selects itself.
		/// </summary>
		private void lblAskFore_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = lblBidFore;
			_backFore = "fore";
		}

		private void lblBidFore_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = lblAskFore;
			_backFore = "fore";
		}

		private void pnlBid2_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlBid2;
			_backFore = "back";
		}

		private void pnlBid3_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlBid3;
			_backFore = "back";
		}

		private void pnlAsk2_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlAsk2;
			_backFore = "back";
		}

		private void pnlAsk1_MouseClick(object sender, MouseEventArgs e) {
			this.SelectedControl = pnlAsk1;
			_backFore = "back";
		}

		/// <summary>
		/// The guard matters only if this runs before any sample was clicked, since the button
		/// starts disabled; a cancelled dialog leaves the colors as they were.
		/// </summary>
		private void btnEdit_Click(object sender, EventArgs e) {
			if(_selectedControl == null) {
				return;
			}
			if(_colorDialog.ShowDialog() == DialogResult.OK) {
				if(_backFore == "back") {
					_selectedControl.BackColor = _colorDialog.Color;
				}
				else {
					_selectedControl.ForeColor = _colorDialog.Color;
				}
			}
		}

		private void btnSave_Click(object sender, EventArgs e) {
			// pnlAsk1 and pnlBid1 stand for their groups because the change handlers keep all
			// three panels of each group the same color.
			_idc.SetColors(this.pnlBuy.BackColor, this.pnlSell.BackColor, this.pnlPrice.BackColor, this.lblPrice.ForeColor, this.pnlAsk1.BackColor, this.pnlBid1.BackColor, this.lblBidFore.ForeColor, this.lblAskFore.ForeColor);
		}

		private void btnSaveToAll_Click(object sender, EventArgs e) {
			_idc.SetColors(this.pnlBuy.BackColor, this.pnlSell.BackColor, this.pnlPrice.BackColor, this.lblPrice.ForeColor, this.pnlAsk1.BackColor, this.pnlBid1.BackColor, this.lblBidFore.ForeColor, this.lblAskFore.ForeColor);
			Program.WindowManager.ColorizeMDWindows(_idc);
		}

		/// <summary>
		/// Each panel's handler copies its color to the other two, and WinForms raises
		/// BackColorChanged only on an actual change, so the chain stops once all three match. For
		/// example, setting pnlAsk2 to red turns pnlAsk1 red, whose handler turns pnlAsk3 red; the
		/// remaining assignments find red already set and raise nothing.
		/// </summary>
		private void pnlAsk1_BackColorChanged(object sender, EventArgs e) {
			this.pnlAsk2.BackColor = pnlAsk1.BackColor;
			this.pnlAsk3.BackColor = pnlAsk1.BackColor;
		}

		private void pnlAsk2_BackColorChanged(object sender, EventArgs e) {
			this.pnlAsk1.BackColor = pnlAsk2.BackColor;
			this.pnlAsk3.BackColor = pnlAsk2.BackColor;
		}

		private void pnlAsk3_BackColorChanged(object sender, EventArgs e) {
			this.pnlAsk1.BackColor = pnlAsk3.BackColor;
			this.pnlAsk2.BackColor = pnlAsk3.BackColor;
		}

		private void pnlBid1_BackColorChanged(object sender, EventArgs e) {
			this.pnlBid2.BackColor = pnlBid1.BackColor;
			this.pnlBid3.BackColor = pnlBid1.BackColor;
		}

		private void pnlBid2_BackColorChanged(object sender, EventArgs e) {
			this.pnlBid1.BackColor = pnlBid2.BackColor;
			this.pnlBid3.BackColor = pnlBid2.BackColor;
		}

		private void pnlBid3_BackColorChanged(object sender, EventArgs e) {
			this.pnlBid1.BackColor = pnlBid3.BackColor;
			this.pnlBid2.BackColor = pnlBid3.BackColor;
		}
	}
}
