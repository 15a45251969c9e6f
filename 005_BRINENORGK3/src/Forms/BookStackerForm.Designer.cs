using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Label = System.Windows.Forms.Label;
using Control = System.Windows.Forms.Control;
using TextBox = System.Windows.Forms.TextBox;
using BRINENOR.GK3.Controls;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Forms
{
    partial class BookStackerForm : IStrategyForm
    {
        // ReSharper disable once InconsistentNaming
        private IContainer components;
        private TableLayoutPanel tableLayoutPanel1;
        private TextBox txtName;
        private Panel panel3;
        private Button btnCancel;
        private Button btnSave;
        private Button btnAddReference;
        private Button btnRemove;
        private Button btnSetPrimary;
        private CheckBox chkDoNotInit;
        private CheckBox chkOffsetOnce;
        private TextBox txtMidpoint;
        private TextBox txtProfitTarget;
        private TextBox txtLotSize;
        private TextBox txtInterval;
        private Button btnProfitTarget;
        private Button btnLotSize;
        private Button btnInterval;
        private Button btnMidpoint;
        private CheckBox chkFreeze;
        private CheckBox chkEnableBids;
        private CheckBox chkEnableOffers;
        private AccountList cmbAccount;
        private NumericUpDown nudOrderQty;
        private ComboBox cmbType;
        private InstrumentPicker instrumentPicker;
        private SelectedInstrumentsControl selectedInstrumentsControl;
        private GroupBox grpBookStacker;
        private TabControl tcBookStacker;
        private TabPage tpOrders;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null) components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.selectedInstrumentsControl = new BRINENOR.GK3.Controls.SelectedInstrumentsControl();
            this.instrumentPicker = new BRINENOR.GK3.Controls.InstrumentPicker();
            this.btnAddReference = new System.Windows.Forms.Button();
            this.btnRemove = new System.Windows.Forms.Button();
            this.btnSetPrimary = new System.Windows.Forms.Button();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.txtName = new System.Windows.Forms.TextBox();
            this.panel3 = new System.Windows.Forms.Panel();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnSave = new System.Windows.Forms.Button();
            this.tcBookStacker = new System.Windows.Forms.TabControl();
            System.Windows.Forms.TabPage tpInstruments = new System.Windows.Forms.TabPage();
            System.Windows.Forms.Label lblInstrumentDescription = new System.Windows.Forms.Label();
            System.Windows.Forms.Label label16 = new System.Windows.Forms.Label();
            System.Windows.Forms.Label label12 = new System.Windows.Forms.Label();
            System.Windows.Forms.Label label11 = new System.Windows.Forms.Label();
            System.Windows.Forms.Label label8 = new System.Windows.Forms.Label();
            this.tpOrders = new System.Windows.Forms.TabPage();
            this.grpBookStacker = new System.Windows.Forms.GroupBox();
            this.chkDoNotInit = new System.Windows.Forms.CheckBox();
            this.chkOffsetOnce = new System.Windows.Forms.CheckBox();
            this.txtMidpoint = new System.Windows.Forms.TextBox();
            this.txtProfitTarget = new System.Windows.Forms.TextBox();
            this.txtLotSize = new System.Windows.Forms.TextBox();
            this.txtInterval = new System.Windows.Forms.TextBox();
            this.btnProfitTarget = new System.Windows.Forms.Button();
            this.btnLotSize = new System.Windows.Forms.Button();
            this.btnInterval = new System.Windows.Forms.Button();
            this.btnMidpoint = new System.Windows.Forms.Button();
            this.chkFreeze = new System.Windows.Forms.CheckBox();
            this.chkEnableBids = new System.Windows.Forms.CheckBox();
            System.Windows.Forms.Label lblProfitTarget = new System.Windows.Forms.Label();
            this.chkEnableOffers = new System.Windows.Forms.CheckBox();
            System.Windows.Forms.Label lblAccount = new System.Windows.Forms.Label();
            this.cmbAccount = new BRINENOR.GK3.Controls.AccountList();
            System.Windows.Forms.Label lblMidPoint = new System.Windows.Forms.Label();
            System.Windows.Forms.Label lblType = new System.Windows.Forms.Label();
            System.Windows.Forms.Label lblInterval = new System.Windows.Forms.Label();
            this.nudOrderQty = new System.Windows.Forms.NumericUpDown();
            this.cmbType = new System.Windows.Forms.ComboBox();
            System.Windows.Forms.Label label17 = new System.Windows.Forms.Label();
            System.Windows.Forms.Label lblOrderQty = new System.Windows.Forms.Label();
            System.Windows.Forms.Label lblLotSize = new System.Windows.Forms.Label();
            System.Windows.Forms.Label lblName = new System.Windows.Forms.Label();
            tpInstruments.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.panel3.SuspendLayout();
            this.tcBookStacker.SuspendLayout();
            this.tpOrders.SuspendLayout();
            this.grpBookStacker.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudOrderQty)).BeginInit();
            this.SuspendLayout();
            // 
            // label17
            // 
            label17.AutoSize = true;
            label17.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label17.ForeColor = System.Drawing.Color.Maroon;
            label17.Location = new System.Drawing.Point(453, 77);
            label17.Name = "label17";
            label17.Size = new System.Drawing.Size(74, 13);
            label17.TabIndex = 20000;
            label17.Text = "*";
            // 
            // lblProfitTarget
            // 
            lblProfitTarget.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblProfitTarget.AutoSize = true;
            lblProfitTarget.Location = new System.Drawing.Point(16, 87);
            lblProfitTarget.Name = "lblProfitTarget";
            lblProfitTarget.Size = new System.Drawing.Size(65, 13);
            lblProfitTarget.TabIndex = 20000;
            lblProfitTarget.Text = "Profit Target";
            // 
            // lblAccount
            // 
            lblAccount.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblAccount.AutoSize = true;
            lblAccount.Location = new System.Drawing.Point(322, 49);
            lblAccount.Name = "lblAccount";
            lblAccount.Size = new System.Drawing.Size(47, 13);
            lblAccount.TabIndex = 20000;
            lblAccount.Text = "Account";
            // 
            // lblMidPoint
            // 
            lblMidPoint.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblMidPoint.AutoSize = true;
            lblMidPoint.Location = new System.Drawing.Point(31, 116);
            lblMidPoint.Name = "lblMidPoint";
            lblMidPoint.Size = new System.Drawing.Size(47, 13);
            lblMidPoint.TabIndex = 20000;
            lblMidPoint.Text = "Midpoint";
            // 
            // lblType
            // 
            lblType.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblType.AutoSize = true;
            lblType.Location = new System.Drawing.Point(309, 22);
            lblType.Name = "lblType";
            lblType.Size = new System.Drawing.Size(60, 13);
            lblType.TabIndex = 20000;
            lblType.Text = "Order Type";
            // 
            // lblInterval
            // 
            lblInterval.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblInterval.AutoSize = true;
            lblInterval.Location = new System.Drawing.Point(36, 24);
            lblInterval.Name = "lblInterval";
            lblInterval.Size = new System.Drawing.Size(42, 13);
            lblInterval.TabIndex = 20000;
            lblInterval.Text = "Interval";
            // 
            // lblOrderQty
            // 
            lblOrderQty.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblOrderQty.AutoSize = true;
            lblOrderQty.Location = new System.Drawing.Point(317, 77);
            lblOrderQty.Name = "lblOrderQty";
            lblOrderQty.Size = new System.Drawing.Size(52, 13);
            lblOrderQty.TabIndex = 20000;
            lblOrderQty.Text = "Order Qty";
            // 
            // lblLotSize
            // 
            lblLotSize.Anchor = System.Windows.Forms.AnchorStyles.None;
            lblLotSize.AutoSize = true;
            lblLotSize.Location = new System.Drawing.Point(33, 56);
            lblLotSize.Name = "lblLotSize";
            lblLotSize.Size = new System.Drawing.Size(45, 13);
            lblLotSize.TabIndex = 20000;
            lblLotSize.Text = "Lot Size";
            // 
            // lblName
            // 
            lblName.Anchor = System.Windows.Forms.AnchorStyles.Right;
            lblName.AutoSize = true;
            lblName.ForeColor = System.Drawing.Color.White;
            lblName.Location = new System.Drawing.Point(0, 3);
            lblName.Margin = new System.Windows.Forms.Padding(0, 0, 3, 0);
            lblName.Name = "lblName";
            lblName.Size = new System.Drawing.Size(35, 13);
            lblName.TabIndex = 2;
            lblName.Text = "Name";
            // 
            // tpInstruments
            // 
            tpInstruments.Controls.Add(this.selectedInstrumentsControl);
            tpInstruments.Controls.Add(this.instrumentPicker);
            tpInstruments.Controls.Add(this.btnAddReference);
            tpInstruments.Controls.Add(this.btnRemove);
            tpInstruments.Controls.Add(this.btnSetPrimary);
            tpInstruments.Controls.Add(lblInstrumentDescription);
            tpInstruments.Location = new System.Drawing.Point(4, 22);
            tpInstruments.Name = "tpInstruments";
            tpInstruments.Padding = new System.Windows.Forms.Padding(3);
            tpInstruments.Size = new System.Drawing.Size(569, 430);
            tpInstruments.TabIndex = 0;
            tpInstruments.Text = "Instruments";
            tpInstruments.UseVisualStyleBackColor = true;
            // 
            // selectedInstrumentsControl
            // 
            this.selectedInstrumentsControl.Location = new System.Drawing.Point(9, 247);
            this.selectedInstrumentsControl.Name = "selectedInstrumentsControl";
            this.selectedInstrumentsControl.Size = new System.Drawing.Size(554, 163);
            this.selectedInstrumentsControl.TabIndex = 8;
            // 
            // instrumentPicker
            // 
            this.instrumentPicker.Location = new System.Drawing.Point(9, 36);
            this.instrumentPicker.Name = "instrumentPicker";
            this.instrumentPicker.Size = new System.Drawing.Size(554, 163);
            this.instrumentPicker.TabIndex = 7;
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
            // label16
            // 
            label16.AutoSize = true;
            label16.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label16.ForeColor = System.Drawing.Color.Maroon;
            label16.Location = new System.Drawing.Point(6, 248);
            label16.Name = "label16";
            label16.Size = new System.Drawing.Size(186, 20);
            label16.TabIndex = 20000;
            label16.Text = "*  Maximum value is 1000";
            // 
            // label12
            // 
            label12.AutoSize = true;
            label12.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label12.ForeColor = System.Drawing.Color.Maroon;
            label12.Location = new System.Drawing.Point(267, 87);
            label12.Name = "label12";
            label12.Size = new System.Drawing.Size(15, 20);
            label12.TabIndex = 20000;
            label12.Text = "*";
            // 
            // label11
            // 
            label11.AutoSize = true;
            label11.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label11.ForeColor = System.Drawing.Color.Maroon;
            label11.Location = new System.Drawing.Point(267, 55);
            label11.Name = "label11";
            label11.Size = new System.Drawing.Size(15, 20);
            label11.TabIndex = 20000;
            label11.Text = "*";
            // 
            // label8
            // 
            label8.AutoSize = true;
            label8.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label8.ForeColor = System.Drawing.Color.Maroon;
            label8.Location = new System.Drawing.Point(267, 24);
            label8.Name = "label8";
            label8.Size = new System.Drawing.Size(15, 20);
            label8.TabIndex = 20000;
            label8.Text = "*";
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
            this.tableLayoutPanel1.Controls.Add(lblName, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.txtName, 1, 0);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(10, 10);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.Padding = new System.Windows.Forms.Padding(0, 0, 0, 5);
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.Size = new System.Drawing.Size(577, 25);
            this.tableLayoutPanel1.TabIndex = 8;
            // 
            // txtName
            // 
            this.txtName.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.txtName.ForeColor = System.Drawing.Color.DarkGray;
            this.txtName.Location = new System.Drawing.Point(38, 0);
            this.txtName.Margin = new System.Windows.Forms.Padding(0);
            this.txtName.Name = "txtName";
            this.txtName.Size = new System.Drawing.Size(129, 20);
            this.txtName.TabIndex = 2;
            this.txtName.Text = "Enter strategy name";
            this.txtName.Enter += new System.EventHandler(this.txtName_Enter);
            this.txtName.Leave += new System.EventHandler(this.txtName_Leave);
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.btnCancel);
            this.panel3.Controls.Add(this.btnSave);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel3.Location = new System.Drawing.Point(10, 491);
            this.panel3.Name = "panel3";
            this.panel3.Padding = new System.Windows.Forms.Padding(0, 5, 0, 0);
            this.panel3.Size = new System.Drawing.Size(577, 32);
            this.panel3.TabIndex = 9;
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
            // tcBookStacker
            // 
            this.tcBookStacker.Controls.Add(tpInstruments);
            this.tcBookStacker.Controls.Add(this.tpOrders);
            this.tcBookStacker.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tcBookStacker.Location = new System.Drawing.Point(10, 35);
            this.tcBookStacker.Name = "tcBookStacker";
            this.tcBookStacker.SelectedIndex = 0;
            this.tcBookStacker.Size = new System.Drawing.Size(577, 456);
            this.tcBookStacker.TabIndex = 10;
            // 
            // tpOrders
            // 
            this.tpOrders.Controls.Add(this.grpBookStacker);
            this.tpOrders.Location = new System.Drawing.Point(4, 22);
            this.tpOrders.Name = "tpOrders";
            this.tpOrders.Padding = new System.Windows.Forms.Padding(3);
            this.tpOrders.Size = new System.Drawing.Size(569, 430);
            this.tpOrders.TabIndex = 1;
            this.tpOrders.Text = "Orders";
            this.tpOrders.UseVisualStyleBackColor = true;
            // 
            // grpBookStacker
            // 
            this.grpBookStacker.Controls.Add(this.chkDoNotInit);
            this.grpBookStacker.Controls.Add(this.chkOffsetOnce);
            this.grpBookStacker.Controls.Add(label16);
            this.grpBookStacker.Controls.Add(label12);
            this.grpBookStacker.Controls.Add(label11);
            this.grpBookStacker.Controls.Add(label8);
            this.grpBookStacker.Controls.Add(this.txtMidpoint);
            this.grpBookStacker.Controls.Add(this.txtProfitTarget);
            this.grpBookStacker.Controls.Add(this.txtLotSize);
            this.grpBookStacker.Controls.Add(this.txtInterval);
            this.grpBookStacker.Controls.Add(this.btnProfitTarget);
            this.grpBookStacker.Controls.Add(this.btnLotSize);
            this.grpBookStacker.Controls.Add(this.btnInterval);
            this.grpBookStacker.Controls.Add(this.btnMidpoint);
            this.grpBookStacker.Controls.Add(this.chkFreeze);
            this.grpBookStacker.Controls.Add(this.chkEnableBids);
            this.grpBookStacker.Controls.Add(lblProfitTarget);
            this.grpBookStacker.Controls.Add(this.chkEnableOffers);
            this.grpBookStacker.Controls.Add(lblAccount);
            this.grpBookStacker.Controls.Add(this.cmbAccount);
            this.grpBookStacker.Controls.Add(lblMidPoint);
            this.grpBookStacker.Controls.Add(lblType);
            this.grpBookStacker.Controls.Add(lblInterval);
            this.grpBookStacker.Controls.Add(this.nudOrderQty);
            this.grpBookStacker.Controls.Add(this.cmbType);
            this.grpBookStacker.Controls.Add(lblOrderQty);
            this.grpBookStacker.Controls.Add(lblLotSize);
            this.grpBookStacker.Dock = System.Windows.Forms.DockStyle.Top;
            this.grpBookStacker.Location = new System.Drawing.Point(3, 3);
            this.grpBookStacker.Name = "grpBookStacker";
            this.grpBookStacker.Size = new System.Drawing.Size(563, 281);
            this.grpBookStacker.TabIndex = 20001;
            this.grpBookStacker.TabStop = false;
            // 
            // chkDoNotInit
            // 
            this.chkDoNotInit.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.chkDoNotInit.AutoSize = true;
            this.chkDoNotInit.Location = new System.Drawing.Point(401, 194);
            this.chkDoNotInit.Name = "chkDoNotInit";
            this.chkDoNotInit.Size = new System.Drawing.Size(111, 17);
            this.chkDoNotInit.TabIndex = 20002;
            this.chkDoNotInit.Text = "Do Not Re-Initiate";
            this.chkDoNotInit.UseVisualStyleBackColor = true;
            this.chkDoNotInit.Visible = false;
            // 
            // chkOffsetOnce
            // 
            this.chkOffsetOnce.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.chkOffsetOnce.AutoSize = true;
            this.chkOffsetOnce.Location = new System.Drawing.Point(375, 171);
            this.chkOffsetOnce.Name = "chkOffsetOnce";
            this.chkOffsetOnce.Size = new System.Drawing.Size(83, 17);
            this.chkOffsetOnce.TabIndex = 20001;
            this.chkOffsetOnce.Text = "Offset Once";
            this.chkOffsetOnce.UseVisualStyleBackColor = true;
            this.chkOffsetOnce.CheckedChanged += new System.EventHandler(this.chkOffsetOnce_CheckedChanged);
            // 
            // txtMidpoint
            // 
            this.txtMidpoint.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.txtMidpoint.Enabled = false;
            this.txtMidpoint.Location = new System.Drawing.Point(165, 113);
            this.txtMidpoint.Name = "txtMidpoint";
            this.txtMidpoint.ReadOnly = true;
            this.txtMidpoint.Size = new System.Drawing.Size(100, 20);
            this.txtMidpoint.TabIndex = 5000;
            // 
            // txtProfitTarget
            // 
            this.txtProfitTarget.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.txtProfitTarget.Enabled = false;
            this.txtProfitTarget.Location = new System.Drawing.Point(165, 84);
            this.txtProfitTarget.Name = "txtProfitTarget";
            this.txtProfitTarget.ReadOnly = true;
            this.txtProfitTarget.Size = new System.Drawing.Size(100, 20);
            this.txtProfitTarget.TabIndex = 4060;
            // 
            // txtLotSize
            // 
            this.txtLotSize.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.txtLotSize.Enabled = false;
            this.txtLotSize.Location = new System.Drawing.Point(165, 54);
            this.txtLotSize.Name = "txtLotSize";
            this.txtLotSize.ReadOnly = true;
            this.txtLotSize.Size = new System.Drawing.Size(100, 20);
            this.txtLotSize.TabIndex = 4020;
            // 
            // txtInterval
            // 
            this.txtInterval.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.txtInterval.Enabled = false;
            this.txtInterval.Location = new System.Drawing.Point(165, 21);
            this.txtInterval.Name = "txtInterval";
            this.txtInterval.ReadOnly = true;
            this.txtInterval.Size = new System.Drawing.Size(100, 20);
            this.txtInterval.TabIndex = 3080;
            // 
            // btnProfitTarget
            // 
            this.btnProfitTarget.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btnProfitTarget.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnProfitTarget.Location = new System.Drawing.Point(84, 82);
            this.btnProfitTarget.Name = "btnProfitTarget";
            this.btnProfitTarget.Size = new System.Drawing.Size(75, 23);
            this.btnProfitTarget.TabIndex = 4050;
            this.btnProfitTarget.Text = "Set";
            this.btnProfitTarget.UseVisualStyleBackColor = true;
            this.btnProfitTarget.Click += new System.EventHandler(this.btnProfitTarget_Click);
            this.btnProfitTarget.Validating += new System.ComponentModel.CancelEventHandler(this.btnProfitTarget_Validating);
            // 
            // btnLotSize
            // 
            this.btnLotSize.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btnLotSize.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnLotSize.Location = new System.Drawing.Point(84, 51);
            this.btnLotSize.Name = "btnLotSize";
            this.btnLotSize.Size = new System.Drawing.Size(75, 23);
            this.btnLotSize.TabIndex = 4010;
            this.btnLotSize.Text = "Set";
            this.btnLotSize.UseVisualStyleBackColor = true;
            this.btnLotSize.Click += new System.EventHandler(this.btnLotSize_Click);
            this.btnLotSize.Validating += new System.ComponentModel.CancelEventHandler(this.btnLotSize_Validating);
            // 
            // btnInterval
            // 
            this.btnInterval.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btnInterval.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnInterval.Location = new System.Drawing.Point(84, 19);
            this.btnInterval.Name = "btnInterval";
            this.btnInterval.Size = new System.Drawing.Size(75, 23);
            this.btnInterval.TabIndex = 3070;
            this.btnInterval.Text = "Set";
            this.btnInterval.UseVisualStyleBackColor = true;
            this.btnInterval.Click += new System.EventHandler(this.btnInterval_Click);
            this.btnInterval.Validating += new System.ComponentModel.CancelEventHandler(this.btnInterval_Validating);
            // 
            // btnMidpoint
            // 
            this.btnMidpoint.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btnMidpoint.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnMidpoint.Location = new System.Drawing.Point(84, 111);
            this.btnMidpoint.Name = "btnMidpoint";
            this.btnMidpoint.Size = new System.Drawing.Size(75, 23);
            this.btnMidpoint.TabIndex = 4090;
            this.btnMidpoint.Text = "Set";
            this.btnMidpoint.UseVisualStyleBackColor = true;
            this.btnMidpoint.Click += new System.EventHandler(this.btnMidpoint_Click);
            this.btnMidpoint.Validating += new System.ComponentModel.CancelEventHandler(this.btnMidpoint_Validating);
            // 
            // chkFreeze
            // 
            this.chkFreeze.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.chkFreeze.AutoSize = true;
            this.chkFreeze.Location = new System.Drawing.Point(375, 148);
            this.chkFreeze.Name = "chkFreeze";
            this.chkFreeze.Size = new System.Drawing.Size(88, 17);
            this.chkFreeze.TabIndex = 5060;
            this.chkFreeze.Text = "Freeze on Fill";
            this.chkFreeze.UseVisualStyleBackColor = true;
            // 
            // chkEnableBids
            // 
            this.chkEnableBids.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.chkEnableBids.AutoSize = true;
            this.chkEnableBids.Checked = true;
            this.chkEnableBids.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkEnableBids.Location = new System.Drawing.Point(375, 102);
            this.chkEnableBids.Name = "chkEnableBids";
            this.chkEnableBids.Size = new System.Drawing.Size(82, 17);
            this.chkEnableBids.TabIndex = 5020;
            this.chkEnableBids.Text = "Enable Bids";
            this.chkEnableBids.UseVisualStyleBackColor = true;
            this.chkEnableBids.CheckedChanged += new System.EventHandler(this.chkEnableBids_CheckedChanged);
            this.chkEnableBids.Validating += new System.ComponentModel.CancelEventHandler(this.chkEnableBids_Validating);
            // 
            // chkEnableOffers
            // 
            this.chkEnableOffers.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.chkEnableOffers.AutoSize = true;
            this.chkEnableOffers.Checked = true;
            this.chkEnableOffers.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkEnableOffers.Location = new System.Drawing.Point(375, 125);
            this.chkEnableOffers.Name = "chkEnableOffers";
            this.chkEnableOffers.Size = new System.Drawing.Size(90, 17);
            this.chkEnableOffers.TabIndex = 5040;
            this.chkEnableOffers.Text = "Enable Offers";
            this.chkEnableOffers.UseVisualStyleBackColor = true;
            this.chkEnableOffers.CheckedChanged += new System.EventHandler(this.chkEnableOffers_CheckedChanged);
            // 
            // cmbAccount
            // 
            this.cmbAccount.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.cmbAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbAccount.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmbAccount.Location = new System.Drawing.Point(375, 46);
            this.cmbAccount.Name = "cmbAccount";
            this.cmbAccount.Size = new System.Drawing.Size(114, 21);
            this.cmbAccount.Sorted = true;
            this.cmbAccount.TabIndex = 4040;
            // 
            // nudOrderQty
            // 
            this.nudOrderQty.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.nudOrderQty.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.nudOrderQty.Location = new System.Drawing.Point(375, 73);
            this.nudOrderQty.Maximum = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.nudOrderQty.Name = "nudOrderQty";
            this.nudOrderQty.Size = new System.Drawing.Size(75, 23);
            this.nudOrderQty.TabIndex = 4080;
            this.nudOrderQty.ValueChanged += new System.EventHandler(this.nudOrderQty_ValueChanged);
            this.nudOrderQty.KeyUp += new System.Windows.Forms.KeyEventHandler(this.nudOrderQty_KeyUp);
            this.nudOrderQty.Validating += new System.ComponentModel.CancelEventHandler(this.nudOrderQty_Validating);
            // 
            // cmbType
            // 
            this.cmbType.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.cmbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbType.Enabled = false;
            this.cmbType.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmbType.FormattingEnabled = true;
            this.cmbType.Location = new System.Drawing.Point(375, 19);
            this.cmbType.Name = "cmbType";
            this.cmbType.Size = new System.Drawing.Size(114, 21);
            this.cmbType.TabIndex = 4000;
            // 
            // BookStackerForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            this.ClientSize = new System.Drawing.Size(597, 533);
            this.Controls.Add(this.tcBookStacker);
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.tableLayoutPanel1);
            this.MinimumSize = new System.Drawing.Size(613, 571);
            this.Name = "BookStackerForm";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Text = "Bookstacker Builder";
            tpInstruments.ResumeLayout(false);
            tpInstruments.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.tcBookStacker.ResumeLayout(false);
            this.tpOrders.ResumeLayout(false);
            this.grpBookStacker.ResumeLayout(false);
            this.grpBookStacker.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudOrderQty)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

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
            add{ FormClosing += value; }
            remove { FormClosing -= value; }
        }
    }
}
