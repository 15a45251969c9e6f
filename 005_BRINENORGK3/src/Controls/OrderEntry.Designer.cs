namespace BRINENOR.GK3.Controls
{
  partial class OrderEntry
  {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components;

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Component Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OrderEntry));
      this.pnlOrder = new System.Windows.Forms.Panel();
      this.btnManglePriceUp = new System.Windows.Forms.Button();
      this.btnManglePriceDown = new System.Windows.Forms.Button();
      this.lblRate = new System.Windows.Forms.Label();
      this.txtRate = new System.Windows.Forms.TextBox();
      this.lblPriceModel = new System.Windows.Forms.Label();
      this.cmbPriceModel = new System.Windows.Forms.ComboBox();
      this.chkGreeks = new System.Windows.Forms.CheckBox();
      this.lblAdapter = new System.Windows.Forms.Label();
      this.lblAdapterText = new System.Windows.Forms.Label();
      this.gbPriceFormat = new System.Windows.Forms.GroupBox();
      this.rbtnDecimal = new System.Windows.Forms.RadioButton();
      this.rbtnNative = new System.Windows.Forms.RadioButton();
      this.lblSource = new System.Windows.Forms.Label();
      this.lblInstrument = new System.Windows.Forms.Label();
      this.btnQtyDown = new System.Windows.Forms.Button();
      this.lblStopTrigger = new System.Windows.Forms.Label();
      this.txtQty = new System.Windows.Forms.TextBox();
      this.txtStopTrigger = new System.Windows.Forms.TextBox();
      this.btnQtyUp = new System.Windows.Forms.Button();
      this.lblType = new System.Windows.Forms.Label();
      this.btnPriceDown = new System.Windows.Forms.Button();
      this.cmbOrderType = new System.Windows.Forms.ComboBox();
      this.txtPrice = new System.Windows.Forms.TextBox();
      this.lblTimeInForce = new System.Windows.Forms.Label();
      this.btnPriceUp = new System.Windows.Forms.Button();
      this.lblAccount = new System.Windows.Forms.Label();
      this.btnBuy = new System.Windows.Forms.Button();
      this.cmbAccount = new AccountList();
      this.btnSell = new System.Windows.Forms.Button();
      this.cmbTIF = new System.Windows.Forms.ComboBox();
      this.toolTip = new System.Windows.Forms.ToolTip(this.components);
      this.pnlOrder.SuspendLayout();
      this.gbPriceFormat.SuspendLayout();
      this.SuspendLayout();
      // 
      // pnlOrder
      // 
      this.pnlOrder.Controls.Add(this.btnManglePriceUp);
      this.pnlOrder.Controls.Add(this.btnManglePriceDown);
      this.pnlOrder.Controls.Add(this.lblRate);
      this.pnlOrder.Controls.Add(this.txtRate);
      this.pnlOrder.Controls.Add(this.lblPriceModel);
      this.pnlOrder.Controls.Add(this.cmbPriceModel);
      this.pnlOrder.Controls.Add(this.chkGreeks);
      this.pnlOrder.Controls.Add(this.lblAdapter);
      this.pnlOrder.Controls.Add(this.lblAdapterText);
      this.pnlOrder.Controls.Add(this.gbPriceFormat);
      this.pnlOrder.Controls.Add(this.lblSource);
      this.pnlOrder.Controls.Add(this.lblInstrument);
      this.pnlOrder.Controls.Add(this.btnQtyDown);
      this.pnlOrder.Controls.Add(this.lblStopTrigger);
      this.pnlOrder.Controls.Add(this.txtQty);
      this.pnlOrder.Controls.Add(this.txtStopTrigger);
      this.pnlOrder.Controls.Add(this.btnQtyUp);
      this.pnlOrder.Controls.Add(this.lblType);
      this.pnlOrder.Controls.Add(this.btnPriceDown);
      this.pnlOrder.Controls.Add(this.cmbOrderType);
      this.pnlOrder.Controls.Add(this.txtPrice);
      this.pnlOrder.Controls.Add(this.lblTimeInForce);
      this.pnlOrder.Controls.Add(this.btnPriceUp);
      this.pnlOrder.Controls.Add(this.lblAccount);
      this.pnlOrder.Controls.Add(this.btnBuy);
      this.pnlOrder.Controls.Add(this.cmbAccount);
      this.pnlOrder.Controls.Add(this.btnSell);
      this.pnlOrder.Controls.Add(this.cmbTIF);
      this.pnlOrder.Location = new System.Drawing.Point(0, 0);
      this.pnlOrder.Margin = new System.Windows.Forms.Padding(0);
      this.pnlOrder.Name = "pnlOrder";
      this.pnlOrder.Size = new System.Drawing.Size(1500, 97);
      this.pnlOrder.TabIndex = 2003;
      // 
      // btnManglePriceUp
      // 
      this.btnManglePriceUp.Font = new System.Drawing.Font("Microsoft Sans Serif", 5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnManglePriceUp.Image = global::BRINENOR.GK3.Properties.Resources.DecreaseExponent;
      this.btnManglePriceUp.Location = new System.Drawing.Point(782, 60);
      this.btnManglePriceUp.Name = "btnManglePriceUp";
      this.btnManglePriceUp.Size = new System.Drawing.Size(30, 30);
      this.btnManglePriceUp.TabIndex = 2019;
      this.toolTip.SetToolTip(this.btnManglePriceUp, "Increase Exponent");
      this.btnManglePriceUp.UseVisualStyleBackColor = true;
      this.btnManglePriceUp.Visible = false;
      this.btnManglePriceUp.Click += new System.EventHandler(this.btnManglePriceUp_Click);
      // 
      // btnManglePriceDown
      // 
      this.btnManglePriceDown.Font = new System.Drawing.Font("Microsoft Sans Serif", 5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnManglePriceDown.Image = global::BRINENOR.GK3.Properties.Resources.IncreaseExponent;
      this.btnManglePriceDown.Location = new System.Drawing.Point(746, 60);
      this.btnManglePriceDown.Name = "btnManglePriceDown";
      this.btnManglePriceDown.Size = new System.Drawing.Size(30, 30);
      this.btnManglePriceDown.TabIndex = 2018;
      this.toolTip.SetToolTip(this.btnManglePriceDown, "Decrease Exponent");
      this.btnManglePriceDown.UseVisualStyleBackColor = true;
      this.btnManglePriceDown.Visible = false;
      this.btnManglePriceDown.Click += new System.EventHandler(this.btnManglePriceDown_Click);
      // 
      // lblRate
      // 
      this.lblRate.AutoSize = true;
      this.lblRate.Location = new System.Drawing.Point(1212, 9);
      this.lblRate.Name = "lblRate";
      this.lblRate.Size = new System.Drawing.Size(30, 13);
      this.lblRate.TabIndex = 2017;
      this.lblRate.Text = "Rate";
      this.lblRate.Visible = false;
      // 
      // txtRate
      // 
      this.txtRate.Location = new System.Drawing.Point(1215, 25);
      this.txtRate.Name = "txtRate";
      this.txtRate.Size = new System.Drawing.Size(100, 20);
      this.txtRate.TabIndex = 2013;
      this.txtRate.Text = "Rate";
      this.txtRate.Visible = false;
      this.txtRate.TextChanged += new System.EventHandler(this.txtRate_TextChanged);
      // 
      // lblPriceModel
      // 
      this.lblPriceModel.AutoSize = true;
      this.lblPriceModel.Location = new System.Drawing.Point(1094, 42);
      this.lblPriceModel.Name = "lblPriceModel";
      this.lblPriceModel.Size = new System.Drawing.Size(63, 13);
      this.lblPriceModel.TabIndex = 2011;
      this.lblPriceModel.Text = "Price Model";
      this.lblPriceModel.Visible = false;
      // 
      // cmbPriceModel
      // 
      this.cmbPriceModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbPriceModel.Enabled = false;
      this.cmbPriceModel.FormattingEnabled = true;
      this.cmbPriceModel.Location = new System.Drawing.Point(1097, 58);
      this.cmbPriceModel.Name = "cmbPriceModel";
      this.cmbPriceModel.Size = new System.Drawing.Size(103, 21);
      this.cmbPriceModel.TabIndex = 2010;
      this.cmbPriceModel.Visible = false;
      this.cmbPriceModel.SelectedIndexChanged += new System.EventHandler(this.cmbPriceModel_SelectedIndexChanged);
      // 
      // chkGreeks
      // 
      this.chkGreeks.AutoSize = true;
      this.chkGreeks.Location = new System.Drawing.Point(1097, 18);
      this.chkGreeks.Name = "chkGreeks";
      this.chkGreeks.Size = new System.Drawing.Size(90, 17);
      this.chkGreeks.TabIndex = 2009;
      this.chkGreeks.Text = "Show Greeks";
      this.chkGreeks.UseVisualStyleBackColor = true;
      this.chkGreeks.CheckedChanged += new System.EventHandler(this.chkGreeks_CheckedChanged);
      // 
      // lblAdapter
      // 
      this.lblAdapter.AutoSize = true;
      this.lblAdapter.Location = new System.Drawing.Point(721, 17);
      this.lblAdapter.Name = "lblAdapter";
      this.lblAdapter.Size = new System.Drawing.Size(92, 13);
      this.lblAdapter.TabIndex = 2008;
      this.lblAdapter.Text = "ADAPTER NAME";
      // 
      // lblAdapterText
      // 
      this.lblAdapterText.AutoSize = true;
      this.lblAdapterText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.lblAdapterText.Location = new System.Drawing.Point(717, 17);
      this.lblAdapterText.Name = "lblAdapterText";
      this.lblAdapterText.Size = new System.Drawing.Size(0, 13);
      this.lblAdapterText.TabIndex = 2007;
      // 
      // gbPriceFormat
      // 
      this.gbPriceFormat.Controls.Add(this.rbtnDecimal);
      this.gbPriceFormat.Controls.Add(this.rbtnNative);
      this.gbPriceFormat.Location = new System.Drawing.Point(995, 17);
      this.gbPriceFormat.Name = "gbPriceFormat";
      this.gbPriceFormat.Size = new System.Drawing.Size(83, 68);
      this.gbPriceFormat.TabIndex = 2004;
      this.gbPriceFormat.TabStop = false;
      this.gbPriceFormat.Text = "Price Format";
      // 
      // rbtnDecimal
      // 
      this.rbtnDecimal.AutoSize = true;
      this.rbtnDecimal.Location = new System.Drawing.Point(10, 41);
      this.rbtnDecimal.Name = "rbtnDecimal";
      this.rbtnDecimal.Size = new System.Drawing.Size(63, 17);
      this.rbtnDecimal.TabIndex = 2002;
      this.rbtnDecimal.Text = "Decimal";
      this.rbtnDecimal.UseVisualStyleBackColor = true;
      this.rbtnDecimal.CheckedChanged += new System.EventHandler(this.rbtnDecimal_CheckedChanged);
      // 
      // rbtnNative
      // 
      this.rbtnNative.AutoSize = true;
      this.rbtnNative.Checked = true;
      this.rbtnNative.Location = new System.Drawing.Point(10, 18);
      this.rbtnNative.Name = "rbtnNative";
      this.rbtnNative.Size = new System.Drawing.Size(56, 17);
      this.rbtnNative.TabIndex = 2003;
      this.rbtnNative.TabStop = true;
      this.rbtnNative.Text = "Native";
      this.rbtnNative.UseVisualStyleBackColor = true;
      this.rbtnNative.CheckedChanged += new System.EventHandler(this.rbtnNative_CheckedChanged);
      // 
      // lblSource
      // 
      this.lblSource.AutoSize = true;
      this.lblSource.Location = new System.Drawing.Point(671, 17);
      this.lblSource.Name = "lblSource";
      this.lblSource.Size = new System.Drawing.Size(44, 13);
      this.lblSource.TabIndex = 2001;
      this.lblSource.Text = "Adapter";
      // 
      // lblInstrument
      // 
      this.lblInstrument.AutoSize = true;
      this.lblInstrument.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.lblInstrument.Location = new System.Drawing.Point(3, 0);
      this.lblInstrument.Name = "lblInstrument";
      this.lblInstrument.Size = new System.Drawing.Size(107, 24);
      this.lblInstrument.TabIndex = 2000;
      this.lblInstrument.Text = "Instrument";
      // 
      // btnQtyDown
      // 
      this.btnQtyDown.Font = new System.Drawing.Font("Microsoft Sans Serif", 20.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnQtyDown.Image = ((System.Drawing.Image)(resources.GetObject("btnQtyDown.Image")));
      this.btnQtyDown.Location = new System.Drawing.Point(156, 62);
      this.btnQtyDown.Margin = new System.Windows.Forms.Padding(3, 1, 1, 3);
      this.btnQtyDown.Name = "btnQtyDown";
      this.btnQtyDown.Size = new System.Drawing.Size(75, 32);
      this.btnQtyDown.TabIndex = 60;
      this.btnQtyDown.UseVisualStyleBackColor = true;
      this.btnQtyDown.Click += new System.EventHandler(this.btnQtyDown_Click);
      // 
      // lblStopTrigger
      // 
      this.lblStopTrigger.AutoSize = true;
      this.lblStopTrigger.Location = new System.Drawing.Point(818, 71);
      this.lblStopTrigger.Name = "lblStopTrigger";
      this.lblStopTrigger.Size = new System.Drawing.Size(65, 13);
      this.lblStopTrigger.TabIndex = 2000;
      this.lblStopTrigger.Text = "Stop Trigger";
      // 
      // txtQty
      // 
      this.txtQty.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.txtQty.Font = new System.Drawing.Font("Microsoft Sans Serif", 38.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.txtQty.Location = new System.Drawing.Point(235, 27);
      this.txtQty.Margin = new System.Windows.Forms.Padding(3, 3, 1, 3);
      this.txtQty.Name = "txtQty";
      this.txtQty.Size = new System.Drawing.Size(112, 65);
      this.txtQty.TabIndex = 20;
      this.txtQty.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      this.txtQty.TextChanged += new System.EventHandler(this.txtQty_TextChanged);
      // 
      // txtStopTrigger
      // 
      this.txtStopTrigger.Location = new System.Drawing.Point(896, 68);
      this.txtStopTrigger.Name = "txtStopTrigger";
      this.txtStopTrigger.Size = new System.Drawing.Size(92, 20);
      this.txtStopTrigger.TabIndex = 200;
      // 
      // btnQtyUp
      // 
      this.btnQtyUp.Font = new System.Drawing.Font("Microsoft Sans Serif", 20.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnQtyUp.ForeColor = System.Drawing.SystemColors.ControlLightLight;
      this.btnQtyUp.Image = ((System.Drawing.Image)(resources.GetObject("btnQtyUp.Image")));
      this.btnQtyUp.Location = new System.Drawing.Point(156, 27);
      this.btnQtyUp.Margin = new System.Windows.Forms.Padding(3, 3, 1, 1);
      this.btnQtyUp.Name = "btnQtyUp";
      this.btnQtyUp.Size = new System.Drawing.Size(75, 34);
      this.btnQtyUp.TabIndex = 40;
      this.btnQtyUp.UseVisualStyleBackColor = true;
      this.btnQtyUp.Click += new System.EventHandler(this.btnQtyUp_Click);
      // 
      // lblType
      // 
      this.lblType.AutoSize = true;
      this.lblType.Location = new System.Drawing.Point(683, 36);
      this.lblType.Name = "lblType";
      this.lblType.Size = new System.Drawing.Size(31, 13);
      this.lblType.TabIndex = 2000;
      this.lblType.Text = "Type";
      // 
      // btnPriceDown
      // 
      this.btnPriceDown.Font = new System.Drawing.Font("Microsoft Sans Serif", 20.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnPriceDown.Image = ((System.Drawing.Image)(resources.GetObject("btnPriceDown.Image")));
      this.btnPriceDown.Location = new System.Drawing.Point(349, 62);
      this.btnPriceDown.Margin = new System.Windows.Forms.Padding(1, 1, 1, 3);
      this.btnPriceDown.Name = "btnPriceDown";
      this.btnPriceDown.Size = new System.Drawing.Size(75, 32);
      this.btnPriceDown.TabIndex = 120;
      this.btnPriceDown.UseVisualStyleBackColor = true;
      this.btnPriceDown.Click += new System.EventHandler(this.btnPriceDown_Click);
      // 
      // cmbOrderType
      // 
      this.cmbOrderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbOrderType.FormattingEnabled = true;
      this.cmbOrderType.Location = new System.Drawing.Point(720, 33);
      this.cmbOrderType.Name = "cmbOrderType";
      this.cmbOrderType.Size = new System.Drawing.Size(92, 21);
      this.cmbOrderType.TabIndex = 180;
      this.cmbOrderType.SelectedIndexChanged += new System.EventHandler(this.cmbOrderType_SelectedIndexChanged);
      // 
      // txtPrice
      // 
      this.txtPrice.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.txtPrice.Font = new System.Drawing.Font("Microsoft Sans Serif", 38.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.txtPrice.Location = new System.Drawing.Point(426, 27);
      this.txtPrice.Margin = new System.Windows.Forms.Padding(1, 3, 1, 3);
      this.txtPrice.Name = "txtPrice";
      this.txtPrice.Size = new System.Drawing.Size(213, 65);
      this.txtPrice.TabIndex = 80;
      this.txtPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      this.txtPrice.TextChanged += new System.EventHandler(this.txtPrice_TextChanged);
      // 
      // lblTimeInForce
      // 
      this.lblTimeInForce.AutoSize = true;
      this.lblTimeInForce.Location = new System.Drawing.Point(818, 44);
      this.lblTimeInForce.Name = "lblTimeInForce";
      this.lblTimeInForce.Size = new System.Drawing.Size(72, 13);
      this.lblTimeInForce.TabIndex = 2000;
      this.lblTimeInForce.Text = "Time In Force";
      // 
      // btnPriceUp
      // 
      this.btnPriceUp.Font = new System.Drawing.Font("Microsoft Sans Serif", 20.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnPriceUp.Image = ((System.Drawing.Image)(resources.GetObject("btnPriceUp.Image")));
      this.btnPriceUp.Location = new System.Drawing.Point(349, 27);
      this.btnPriceUp.Margin = new System.Windows.Forms.Padding(1, 3, 1, 1);
      this.btnPriceUp.Name = "btnPriceUp";
      this.btnPriceUp.Size = new System.Drawing.Size(75, 34);
      this.btnPriceUp.TabIndex = 100;
      this.btnPriceUp.UseVisualStyleBackColor = true;
      this.btnPriceUp.Click += new System.EventHandler(this.btnPriceUp_Click);
      // 
      // lblAccount
      // 
      this.lblAccount.AutoSize = true;
      this.lblAccount.Location = new System.Drawing.Point(818, 17);
      this.lblAccount.Name = "lblAccount";
      this.lblAccount.Size = new System.Drawing.Size(47, 13);
      this.lblAccount.TabIndex = 2000;
      this.lblAccount.Text = "Account";
      // 
      // btnBuy
      // 
      this.btnBuy.BackColor = System.Drawing.SystemColors.Control;
      this.btnBuy.Enabled = false;
      this.btnBuy.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.btnBuy.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnBuy.ForeColor = System.Drawing.Color.White;
      this.btnBuy.Location = new System.Drawing.Point(3, 62);
      this.btnBuy.Name = "btnBuy";
      this.btnBuy.Size = new System.Drawing.Size(147, 32);
      this.btnBuy.TabIndex = 130;
      this.btnBuy.Text = "Buy";
      this.btnBuy.UseVisualStyleBackColor = false;
      this.btnBuy.Click += new System.EventHandler(this.btnBuy_Click);
      // 
      // cmbAccount
      // 
      this.cmbAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbAccount.Enabled = false;
      this.cmbAccount.Location = new System.Drawing.Point(896, 14);
      this.cmbAccount.Name = "cmbAccount";
      this.cmbAccount.Size = new System.Drawing.Size(92, 21);
      this.cmbAccount.Sorted = true;
      this.cmbAccount.TabIndex = 140;
      this.cmbAccount.SelectionChangeCommitted += new System.EventHandler(this.cmbAccount_SelectionChangeCommitted);
      // 
      // btnSell
      // 
      this.btnSell.BackColor = System.Drawing.SystemColors.Control;
      this.btnSell.Enabled = false;
      this.btnSell.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.btnSell.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.btnSell.Location = new System.Drawing.Point(3, 27);
      this.btnSell.Name = "btnSell";
      this.btnSell.Size = new System.Drawing.Size(147, 32);
      this.btnSell.TabIndex = 125;
      this.btnSell.Text = "Sell";
      this.btnSell.UseVisualStyleBackColor = false;
      this.btnSell.Click += new System.EventHandler(this.btnSell_Click);
      // 
      // cmbTIF
      // 
      this.cmbTIF.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbTIF.FormattingEnabled = true;
      this.cmbTIF.Location = new System.Drawing.Point(896, 41);
      this.cmbTIF.Name = "cmbTIF";
      this.cmbTIF.Size = new System.Drawing.Size(92, 21);
      this.cmbTIF.TabIndex = 160;
      // 
      // OrderEntry
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BackColor = System.Drawing.Color.Gainsboro;
      this.Controls.Add(this.pnlOrder);
      this.Name = "OrderEntry";
      this.Size = new System.Drawing.Size(1500, 97);
      this.pnlOrder.ResumeLayout(false);
      this.pnlOrder.PerformLayout();
      this.gbPriceFormat.ResumeLayout(false);
      this.gbPriceFormat.PerformLayout();
      this.ResumeLayout(false);

    }

    #endregion

    private System.Windows.Forms.Label lblAdapterText;
    private System.Windows.Forms.GroupBox gbPriceFormat;
    private System.Windows.Forms.RadioButton rbtnDecimal;
    private System.Windows.Forms.RadioButton rbtnNative;
    private System.Windows.Forms.Label lblSource;
    private System.Windows.Forms.Label lblInstrument;
    private System.Windows.Forms.Label lblStopTrigger;
    private System.Windows.Forms.TextBox txtStopTrigger;
    private System.Windows.Forms.Label lblType;
    private System.Windows.Forms.ComboBox cmbOrderType;
    private System.Windows.Forms.Label lblTimeInForce;
    private System.Windows.Forms.Label lblAccount;
    private System.Windows.Forms.Button btnBuy;
    private AccountList cmbAccount;
    private System.Windows.Forms.Button btnSell;
    private System.Windows.Forms.ComboBox cmbTIF;
    private System.Windows.Forms.Button btnQtyDown;
    private System.Windows.Forms.TextBox txtQty;
    private System.Windows.Forms.Button btnQtyUp;
    private System.Windows.Forms.Button btnPriceDown;
    private System.Windows.Forms.TextBox txtPrice;
    private System.Windows.Forms.Button btnPriceUp;
    private System.Windows.Forms.Label lblAdapter;
    private System.Windows.Forms.Label lblPriceModel;
    private System.Windows.Forms.ComboBox cmbPriceModel;
    private System.Windows.Forms.CheckBox chkGreeks;
    private System.Windows.Forms.TextBox txtRate;
    private System.Windows.Forms.Panel pnlOrder;
    private System.Windows.Forms.Label lblRate;
    private System.Windows.Forms.Button btnManglePriceUp;
    private System.Windows.Forms.Button btnManglePriceDown;
    private System.Windows.Forms.ToolTip toolTip;
  }
}
