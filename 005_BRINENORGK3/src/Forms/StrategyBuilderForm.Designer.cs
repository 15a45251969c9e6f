namespace BRINENOR.GK3.Forms
{
	internal partial class StrategyBuilderForm
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		private void InitializeComponent()
		{
			this.btnSave = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.tcOptionsFormula = new System.Windows.Forms.TabControl();
			this.tpInstruments = new System.Windows.Forms.TabPage();
			this.selectedInstrumentsPanel = new BRINENOR.GK3.Controls.SelectedInstrumentsControl();
			this.instrumentPicker = new BRINENOR.GK3.Controls.InstrumentPicker();
			this.btnAddReference = new System.Windows.Forms.Button();
			this.btnRemove = new System.Windows.Forms.Button();
			this.btnSetPrimary = new System.Windows.Forms.Button();
			this.tpOrders = new System.Windows.Forms.TabPage();
			this.pnlSkitPanel = new System.Windows.Forms.Panel();
			this.tblOrderBoxes = new System.Windows.Forms.TableLayoutPanel();
			this.panel10 = new System.Windows.Forms.Panel();
			this.btnAddOrder = new System.Windows.Forms.Button();
			this.cmbAddOrderType = new System.Windows.Forms.ComboBox();
			this.tbConstantValue1 = new System.Windows.Forms.TextBox();
			this.lblRiskFreeRate = new System.Windows.Forms.Label();
			this.tbConstantValue2 = new System.Windows.Forms.TextBox();
			this.tbRiskFreeRate = new System.Windows.Forms.TextBox();
			this.lblConstantValue1 = new System.Windows.Forms.Label();
			this.lblConstantValue2 = new System.Windows.Forms.Label();
			this.panel3 = new System.Windows.Forms.Panel();
			this.lblExpiry = new System.Windows.Forms.Label();
			this.dtpExpiry = new System.Windows.Forms.DateTimePicker();
			this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			this.lblName = new System.Windows.Forms.Label();
			this.cmbAccount = new BRINENOR.GK3.Controls.AccountList();
			this.lblDefaultAccount = new System.Windows.Forms.Label();
			this.txtName = new System.Windows.Forms.TextBox();
			System.Windows.Forms.Label lblInstrumentDescription = new System.Windows.Forms.Label();
			this.tcOptionsFormula.SuspendLayout();
			this.tpInstruments.SuspendLayout();
			this.tpOrders.SuspendLayout();
			this.pnlSkitPanel.SuspendLayout();
			this.panel10.SuspendLayout();
			this.panel3.SuspendLayout();
			this.tableLayoutPanel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// lblInstrumentDescription
			// 
			lblInstrumentDescription.AutoSize = true;
			lblInstrumentDescription.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			lblInstrumentDescription.Location = new System.Drawing.Point(6, 17);
			lblInstrumentDescription.Name = "lblInstrumentDescription";
			lblInstrumentDescription.Size = new System.Drawing.Size(146, 16);
			lblInstrumentDescription.TabIndex = 1;
			lblInstrumentDescription.Text = "Instrument Descriptions";
			// 
			// btnSave
			// 
			this.btnSave.BackColor = System.Drawing.SystemColors.Control;
			this.btnSave.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnSave.Dock = System.Windows.Forms.DockStyle.Left;
			this.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnSave.Location = new System.Drawing.Point(0, 5);
			this.btnSave.Name = "btnSave";
			this.btnSave.Size = new System.Drawing.Size(125, 27);
			this.btnSave.TabIndex = 5;
			this.btnSave.Text = "Save";
			this.btnSave.UseVisualStyleBackColor = false;
			this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.BackColor = System.Drawing.SystemColors.Control;
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnCancel.Location = new System.Drawing.Point(452, 5);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(125, 27);
			this.btnCancel.TabIndex = 6;
			this.btnCancel.Text = "Cancel";
			this.btnCancel.UseVisualStyleBackColor = false;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// tcOptionsFormula
			// 
			this.tcOptionsFormula.Controls.Add(this.tpInstruments);
			this.tcOptionsFormula.Controls.Add(this.tpOrders);
			this.tcOptionsFormula.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tcOptionsFormula.Location = new System.Drawing.Point(10, 36);
			this.tcOptionsFormula.Name = "tcOptionsFormula";
			this.tcOptionsFormula.SelectedIndex = 0;
			this.tcOptionsFormula.Size = new System.Drawing.Size(577, 455);
			this.tcOptionsFormula.TabIndex = 0;
			// 
			// tpInstruments
			// 
			this.tpInstruments.Controls.Add(this.selectedInstrumentsPanel);
			this.tpInstruments.Controls.Add(this.instrumentPicker);
			this.tpInstruments.Controls.Add(this.btnAddReference);
			this.tpInstruments.Controls.Add(this.btnRemove);
			this.tpInstruments.Controls.Add(this.btnSetPrimary);
			this.tpInstruments.Controls.Add(lblInstrumentDescription);
			this.tpInstruments.Location = new System.Drawing.Point(4, 22);
			this.tpInstruments.Name = "tpInstruments";
			this.tpInstruments.Padding = new System.Windows.Forms.Padding(3);
			this.tpInstruments.Size = new System.Drawing.Size(569, 429);
			this.tpInstruments.TabIndex = 0;
			this.tpInstruments.Text = "Instruments";
			this.tpInstruments.UseVisualStyleBackColor = true;
			// 
			// selectedInstrumentsPanel
			// 
			this.selectedInstrumentsPanel.Location = new System.Drawing.Point(9, 247);
			this.selectedInstrumentsPanel.Name = "selectedInstrumentsPanel";
			this.selectedInstrumentsPanel.Size = new System.Drawing.Size(554, 163);
			this.selectedInstrumentsPanel.TabIndex = 10;
			// 
			// instrumentPicker
			// 
			this.instrumentPicker.Location = new System.Drawing.Point(9, 36);
			this.instrumentPicker.Name = "instrumentPicker";
			this.instrumentPicker.Size = new System.Drawing.Size(554, 163);
			this.instrumentPicker.TabIndex = 9;
			// 
			// btnAddReference
			// 
			this.btnAddReference.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnAddReference.Location = new System.Drawing.Point(448, 205);
			this.btnAddReference.Name = "btnAddReference";
			this.btnAddReference.Size = new System.Drawing.Size(115, 36);
			this.btnAddReference.TabIndex = 4;
			this.btnAddReference.Text = "Add As Reference";
			this.btnAddReference.UseVisualStyleBackColor = true;
			this.btnAddReference.Click += new System.EventHandler(this.btnAddReference_Click);
			// 
			// btnRemove
			// 
			this.btnRemove.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnRemove.Location = new System.Drawing.Point(111, 205);
			this.btnRemove.Name = "btnRemove";
			this.btnRemove.Size = new System.Drawing.Size(92, 36);
			this.btnRemove.TabIndex = 3;
			this.btnRemove.Text = "Remove";
			this.btnRemove.UseVisualStyleBackColor = true;
			this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
			// 
			// btnSetPrimary
			// 
			this.btnSetPrimary.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnSetPrimary.Location = new System.Drawing.Point(9, 205);
			this.btnSetPrimary.Name = "btnSetPrimary";
			this.btnSetPrimary.Size = new System.Drawing.Size(96, 36);
			this.btnSetPrimary.TabIndex = 2;
			this.btnSetPrimary.Text = "Set As Primary";
			this.btnSetPrimary.UseVisualStyleBackColor = true;
			this.btnSetPrimary.Click += new System.EventHandler(this.btnSetPrimary_Click);
			// 
			// tpOrders
			// 
			this.tpOrders.Controls.Add(this.pnlSkitPanel);
			this.tpOrders.Controls.Add(this.panel10);
			this.tpOrders.Location = new System.Drawing.Point(4, 22);
			this.tpOrders.Name = "tpOrders";
			this.tpOrders.Padding = new System.Windows.Forms.Padding(3);
			this.tpOrders.Size = new System.Drawing.Size(569, 429);
			this.tpOrders.TabIndex = 1;
			this.tpOrders.Text = "Orders";
			this.tpOrders.UseVisualStyleBackColor = true;
			// 
			// pnlSkitPanel
			// 
			this.pnlSkitPanel.AutoScroll = true;
			this.pnlSkitPanel.Controls.Add(this.tblOrderBoxes);
			this.pnlSkitPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pnlSkitPanel.Location = new System.Drawing.Point(3, 40);
			this.pnlSkitPanel.Name = "pnlSkitPanel";
			this.pnlSkitPanel.Size = new System.Drawing.Size(563, 386);
			this.pnlSkitPanel.TabIndex = 13;
			// 
			// tblOrderBoxes
			// 
			this.tblOrderBoxes.AutoSize = true;
			this.tblOrderBoxes.ColumnCount = 1;
			this.tblOrderBoxes.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.tblOrderBoxes.Location = new System.Drawing.Point(0, 0);
			this.tblOrderBoxes.Name = "tblOrderBoxes";
			this.tblOrderBoxes.RowCount = 1;
			this.tblOrderBoxes.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tblOrderBoxes.Size = new System.Drawing.Size(482, 369);
			this.tblOrderBoxes.TabIndex = 12;
			// 
			// panel10
			// 
			this.panel10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.panel10.Controls.Add(this.btnAddOrder);
			this.panel10.Controls.Add(this.cmbAddOrderType);
			this.panel10.Controls.Add(this.tbConstantValue1);
			this.panel10.Controls.Add(this.lblRiskFreeRate);
			this.panel10.Controls.Add(this.tbConstantValue2);
			this.panel10.Controls.Add(this.tbRiskFreeRate);
			this.panel10.Controls.Add(this.lblConstantValue1);
			this.panel10.Controls.Add(this.lblConstantValue2);
			this.panel10.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel10.Location = new System.Drawing.Point(3, 3);
			this.panel10.Name = "panel10";
			this.panel10.Size = new System.Drawing.Size(563, 37);
			this.panel10.TabIndex = 13;
			// 
			// btnAddOrder
			// 
			this.btnAddOrder.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnAddOrder.Location = new System.Drawing.Point(3, 5);
			this.btnAddOrder.Name = "btnAddOrder";
			this.btnAddOrder.Size = new System.Drawing.Size(75, 24);
			this.btnAddOrder.TabIndex = 0;
			this.btnAddOrder.Text = "Add Order";
			this.btnAddOrder.UseVisualStyleBackColor = true;
			this.btnAddOrder.Click += new System.EventHandler(this.btnAddOrder_Click);
			// 
			// cmbAddOrderType
			// 
			this.cmbAddOrderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbAddOrderType.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmbAddOrderType.FormattingEnabled = true;
			this.cmbAddOrderType.Items.AddRange(new object[] {
			"Option",
			"Event",
			"Formula"});
			this.cmbAddOrderType.Location = new System.Drawing.Point(84, 7);
			this.cmbAddOrderType.Name = "cmbAddOrderType";
			this.cmbAddOrderType.Size = new System.Drawing.Size(86, 21);
			this.cmbAddOrderType.TabIndex = 9;
			// 
			// tbConstantValue1
			// 
			this.tbConstantValue1.Location = new System.Drawing.Point(221, 8);
			this.tbConstantValue1.Name = "tbConstantValue1";
			this.tbConstantValue1.Size = new System.Drawing.Size(37, 20);
			this.tbConstantValue1.TabIndex = 1;
			this.tbConstantValue1.TextChanged += new System.EventHandler(this.tbConstantValue1_TextChanged);
			// 
			// lblRiskFreeRate
			// 
			this.lblRiskFreeRate.AutoSize = true;
			this.lblRiskFreeRate.Location = new System.Drawing.Point(357, 12);
			this.lblRiskFreeRate.Name = "lblRiskFreeRate";
			this.lblRiskFreeRate.Size = new System.Drawing.Size(63, 13);
			this.lblRiskFreeRate.TabIndex = 6;
			this.lblRiskFreeRate.Text = "Risk Free %";
			// 
			// tbConstantValue2
			// 
			this.tbConstantValue2.Location = new System.Drawing.Point(297, 8);
			this.tbConstantValue2.Name = "tbConstantValue2";
			this.tbConstantValue2.Size = new System.Drawing.Size(40, 20);
			this.tbConstantValue2.TabIndex = 2;
			this.tbConstantValue2.TextChanged += new System.EventHandler(this.tbConstantValue2_TextChanged);
			// 
			// tbRiskFreeRate
			// 
			this.tbRiskFreeRate.Location = new System.Drawing.Point(426, 8);
			this.tbRiskFreeRate.Name = "tbRiskFreeRate";
			this.tbRiskFreeRate.Size = new System.Drawing.Size(50, 20);
			this.tbRiskFreeRate.TabIndex = 5;
			this.tbRiskFreeRate.TextChanged += new System.EventHandler(this.tbRiskFreeRate_TextChanged);
			// 
			// lblConstantValue1
			// 
			this.lblConstantValue1.AutoSize = true;
			this.lblConstantValue1.Location = new System.Drawing.Point(188, 12);
			this.lblConstantValue1.Name = "lblConstantValue1";
			this.lblConstantValue1.Size = new System.Drawing.Size(27, 13);
			this.lblConstantValue1.TabIndex = 3;
			this.lblConstantValue1.Text = "CV1";
			// 
			// lblConstantValue2
			// 
			this.lblConstantValue2.AutoSize = true;
			this.lblConstantValue2.Location = new System.Drawing.Point(264, 12);
			this.lblConstantValue2.Name = "lblConstantValue2";
			this.lblConstantValue2.Size = new System.Drawing.Size(27, 13);
			this.lblConstantValue2.TabIndex = 4;
			this.lblConstantValue2.Text = "CV2";
			// 
			// panel3
			// 
			this.panel3.Controls.Add(this.lblExpiry);
			this.panel3.Controls.Add(this.btnCancel);
			this.panel3.Controls.Add(this.btnSave);
			this.panel3.Controls.Add(this.dtpExpiry);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel3.Location = new System.Drawing.Point(10, 491);
			this.panel3.Name = "panel3";
			this.panel3.Padding = new System.Windows.Forms.Padding(0, 5, 0, 0);
			this.panel3.Size = new System.Drawing.Size(577, 32);
			this.panel3.TabIndex = 7;
			// 
			// lblExpiry
			// 
			this.lblExpiry.AutoSize = true;
			this.lblExpiry.ForeColor = System.Drawing.Color.White;
			this.lblExpiry.Location = new System.Drawing.Point(219, 12);
			this.lblExpiry.Name = "lblExpiry";
			this.lblExpiry.Size = new System.Drawing.Size(35, 13);
			this.lblExpiry.TabIndex = 7;
			this.lblExpiry.Text = "Expiry";
			// 
			// dtpExpiry
			// 
			this.dtpExpiry.Location = new System.Drawing.Point(260, 8);
			this.dtpExpiry.Name = "dtpExpiry";
			this.dtpExpiry.Size = new System.Drawing.Size(183, 20);
			this.dtpExpiry.TabIndex = 5;
			this.dtpExpiry.ValueChanged += new System.EventHandler(this.dtpExpiry_ValueChanged);
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.AutoSize = true;
			this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.tableLayoutPanel1.ColumnCount = 5;
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.tableLayoutPanel1.Controls.Add(this.lblName, 0, 0);
			this.tableLayoutPanel1.Controls.Add(this.cmbAccount, 4, 0);
			this.tableLayoutPanel1.Controls.Add(this.lblDefaultAccount, 3, 0);
			this.tableLayoutPanel1.Controls.Add(this.txtName, 1, 0);
			this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.tableLayoutPanel1.Location = new System.Drawing.Point(10, 10);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.Padding = new System.Windows.Forms.Padding(0, 0, 0, 5);
			this.tableLayoutPanel1.RowCount = 1;
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tableLayoutPanel1.Size = new System.Drawing.Size(577, 26);
			this.tableLayoutPanel1.TabIndex = 7;
			// 
			// lblName
			// 
			this.lblName.Anchor = System.Windows.Forms.AnchorStyles.Right;
			this.lblName.AutoSize = true;
			this.lblName.ForeColor = System.Drawing.Color.White;
			this.lblName.Location = new System.Drawing.Point(0, 4);
			this.lblName.Margin = new System.Windows.Forms.Padding(0, 0, 3, 0);
			this.lblName.Name = "lblName";
			this.lblName.Size = new System.Drawing.Size(35, 13);
			this.lblName.TabIndex = 2;
			this.lblName.Text = "Name";
			// 
			// cmbAccount
			// 
			this.cmbAccount.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.cmbAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbAccount.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmbAccount.Location = new System.Drawing.Point(431, 0);
			this.cmbAccount.Margin = new System.Windows.Forms.Padding(0);
			this.cmbAccount.Name = "cmbAccount";
			this.cmbAccount.Size = new System.Drawing.Size(146, 21);
			this.cmbAccount.Sorted = true;
			this.cmbAccount.TabIndex = 3;
			this.cmbAccount.SelectedIndexChanged += new System.EventHandler(this.cmbAccount_SelectedIndexChanged);
			// 
			// lblDefaultAccount
			// 
			this.lblDefaultAccount.Anchor = System.Windows.Forms.AnchorStyles.Right;
			this.lblDefaultAccount.AutoSize = true;
			this.lblDefaultAccount.ForeColor = System.Drawing.Color.White;
			this.lblDefaultAccount.Location = new System.Drawing.Point(344, 4);
			this.lblDefaultAccount.Name = "lblDefaultAccount";
			this.lblDefaultAccount.Size = new System.Drawing.Size(84, 13);
			this.lblDefaultAccount.TabIndex = 4;
			this.lblDefaultAccount.Text = "Default Account";
			// 
			// txtName
			// 
			this.txtName.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.txtName.ForeColor = System.Drawing.Color.DarkGray;
			this.txtName.Location = new System.Drawing.Point(38, 0);
			this.txtName.Margin = new System.Windows.Forms.Padding(0);
			this.txtName.Name = "txtName";
			this.txtName.Size = new System.Drawing.Size(129, 20);
			this.txtName.TabIndex = 1;
			this.txtName.Text = "Enter strategy name";
			this.txtName.Enter += new System.EventHandler(this.txtName_Enter);
			this.txtName.Leave += new System.EventHandler(this.txtName_Leave);
			// 
			// StrategyBuilderForm
			// 
			this.AcceptButton = this.btnSave;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange;
			this.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(597, 533);
			this.Controls.Add(this.tcOptionsFormula);
			this.Controls.Add(this.panel3);
			this.Controls.Add(this.tableLayoutPanel1);
			this.MinimumSize = new System.Drawing.Size(613, 571);
			this.Name = "StrategyBuilderForm";
			this.Padding = new System.Windows.Forms.Padding(10);
			this.Text = "Formula Strategy Builder";
			this.tcOptionsFormula.ResumeLayout(false);
			this.tpInstruments.ResumeLayout(false);
			this.tpInstruments.PerformLayout();
			this.tpOrders.ResumeLayout(false);
			this.pnlSkitPanel.ResumeLayout(false);
			this.pnlSkitPanel.PerformLayout();
			this.panel10.ResumeLayout(false);
			this.panel10.PerformLayout();
			this.panel3.ResumeLayout(false);
			this.panel3.PerformLayout();
			this.tableLayoutPanel1.ResumeLayout(false);
			this.tableLayoutPanel1.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion

		private System.Windows.Forms.TabControl tcOptionsFormula;
		private System.Windows.Forms.TabPage tpInstruments;
		private System.Windows.Forms.TabPage tpOrders;
		private System.Windows.Forms.Label lblRiskFreeRate;
		private System.Windows.Forms.TextBox tbRiskFreeRate;
		private System.Windows.Forms.Label lblConstantValue2;
		private System.Windows.Forms.Label lblConstantValue1;
		private System.Windows.Forms.TextBox tbConstantValue2;
		private System.Windows.Forms.TextBox tbConstantValue1;
		private System.Windows.Forms.Button btnAddOrder;
		private System.Windows.Forms.TextBox txtName;
		private System.Windows.Forms.Label lblName;
		private BRINENOR.GK3.Controls.AccountList cmbAccount;
		private System.Windows.Forms.Label lblDefaultAccount;
		private System.Windows.Forms.ComboBox cmbAddOrderType;
		private System.Windows.Forms.Button btnAddReference;
		private System.Windows.Forms.Button btnRemove;
		private System.Windows.Forms.Button btnSetPrimary;
		private System.Windows.Forms.Button btnSave;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.Panel pnlSkitPanel;
		private System.Windows.Forms.TableLayoutPanel tblOrderBoxes;
		private System.Windows.Forms.Panel panel10;
		private System.Windows.Forms.Button btnCancel;
		private BRINENOR.GK3.Controls.InstrumentPicker instrumentPicker;
		private BRINENOR.GK3.Controls.SelectedInstrumentsControl selectedInstrumentsPanel;
		private System.Windows.Forms.Label lblExpiry;
		private System.Windows.Forms.DateTimePicker dtpExpiry;
	}
}
