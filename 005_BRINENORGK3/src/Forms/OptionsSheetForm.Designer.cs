namespace BRINENOR.GK3.Forms
{
    partial class OptionsSheetForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OptionsSheetForm));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            this.instrumentPicker = new BRINENOR.GK3.Controls.InstrumentPicker();
            this.txtStrikeEnd = new System.Windows.Forms.TextBox();
            this.txtStrikeStart = new System.Windows.Forms.TextBox();
            this.chkCalls = new System.Windows.Forms.CheckBox();
            this.chkPuts = new System.Windows.Forms.CheckBox();
            this.txtStrikeInterval = new System.Windows.Forms.TextBox();
            this.lblStrikeInterval = new System.Windows.Forms.Label();
            this.lblStrikeRange = new System.Windows.Forms.Label();
            this.txtPriceInterval = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.txtPriceStart = new System.Windows.Forms.TextBox();
            this.txtPriceEnd = new System.Windows.Forms.TextBox();
            this.btnPreview = new System.Windows.Forms.Button();
            this.btnPrint = new System.Windows.Forms.Button();
            this.printDocument = new System.Drawing.Printing.PrintDocument();
            this.printDialog = new System.Windows.Forms.PrintDialog();
            this.printPreviewDialog = new System.Windows.Forms.PrintPreviewDialog();
            this.panel1 = new System.Windows.Forms.Panel();
            this.rbLandscape = new System.Windows.Forms.RadioButton();
            this.rbPortrait = new System.Windows.Forms.RadioButton();
            this.DataGridView = new System.Windows.Forms.DataGridView();
            this.panel2 = new System.Windows.Forms.Panel();
            this.panel3 = new System.Windows.Forms.Panel();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.nudUp = new System.Windows.Forms.NumericUpDown();
            this.nudDown = new System.Windows.Forms.NumericUpDown();
            this.btnSkew = new System.Windows.Forms.Button();
            this.btnSyncToSettlement = new System.Windows.Forms.Button();
            this.dgvVols = new System.Windows.Forms.DataGridView();
            this.descriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.volatilityDataGridViewTextBoxColumn = new BRINENOR.GK3.Controls.DataGridViewNumericUpDownColumn();
            this.volatilityDataItemBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DataGridView)).BeginInit();
            this.panel2.SuspendLayout();
            this.panel3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudUp)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvVols)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.volatilityDataItemBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // instrumentPicker
            // 
            this.instrumentPicker.Location = new System.Drawing.Point(0, 0);
            this.instrumentPicker.Name = "instrumentPicker";
            this.instrumentPicker.Size = new System.Drawing.Size(391, 196);
            this.instrumentPicker.TabIndex = 0;
            // 
            // txtStrikeEnd
            // 
            this.txtStrikeEnd.Location = new System.Drawing.Point(115, 224);
            this.txtStrikeEnd.Name = "txtStrikeEnd";
            this.txtStrikeEnd.Size = new System.Drawing.Size(100, 20);
            this.txtStrikeEnd.TabIndex = 4;
            this.txtStrikeEnd.Text = "0";
            this.txtStrikeEnd.KeyUp += new System.Windows.Forms.KeyEventHandler(this.txtStrikeEnd_KeyUp);
            // 
            // txtStrikeStart
            // 
            this.txtStrikeStart.Location = new System.Drawing.Point(12, 224);
            this.txtStrikeStart.Name = "txtStrikeStart";
            this.txtStrikeStart.Size = new System.Drawing.Size(100, 20);
            this.txtStrikeStart.TabIndex = 3;
            this.txtStrikeStart.Text = "0";
            this.txtStrikeStart.KeyUp += new System.Windows.Forms.KeyEventHandler(this.txtStrikeStart_KeyUp);
            // 
            // chkCalls
            // 
            this.chkCalls.AutoSize = true;
            this.chkCalls.Checked = true;
            this.chkCalls.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkCalls.Location = new System.Drawing.Point(12, 344);
            this.chkCalls.Name = "chkCalls";
            this.chkCalls.Size = new System.Drawing.Size(48, 17);
            this.chkCalls.TabIndex = 0;
            this.chkCalls.Text = "Calls";
            this.chkCalls.UseVisualStyleBackColor = true;
            this.chkCalls.CheckedChanged += new System.EventHandler(this.chkCalls_CheckedChanged);
            // 
            // chkPuts
            // 
            this.chkPuts.AutoSize = true;
            this.chkPuts.Checked = true;
            this.chkPuts.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkPuts.Location = new System.Drawing.Point(12, 366);
            this.chkPuts.Name = "chkPuts";
            this.chkPuts.Size = new System.Drawing.Size(47, 17);
            this.chkPuts.TabIndex = 1;
            this.chkPuts.Text = "Puts";
            this.chkPuts.UseVisualStyleBackColor = true;
            this.chkPuts.CheckedChanged += new System.EventHandler(this.chkPuts_CheckedChanged);
            // 
            // txtStrikeInterval
            // 
            this.txtStrikeInterval.Location = new System.Drawing.Point(253, 224);
            this.txtStrikeInterval.Name = "txtStrikeInterval";
            this.txtStrikeInterval.Size = new System.Drawing.Size(100, 20);
            this.txtStrikeInterval.TabIndex = 7;
            this.txtStrikeInterval.Text = "0"; 
            this.txtStrikeInterval.KeyUp += new System.Windows.Forms.KeyEventHandler(this.txtStrikeInterval_KeyUp);
            // 
            // lblStrikeInterval
            // 
            this.lblStrikeInterval.AutoSize = true;
            this.lblStrikeInterval.Location = new System.Drawing.Point(250, 208);
            this.lblStrikeInterval.Name = "lblStrikeInterval";
            this.lblStrikeInterval.Size = new System.Drawing.Size(72, 13);
            this.lblStrikeInterval.TabIndex = 6;
            this.lblStrikeInterval.Text = "Strike Interval";
            // 
            // lblStrikeRange
            // 
            this.lblStrikeRange.AutoSize = true;
            this.lblStrikeRange.Location = new System.Drawing.Point(9, 208);
            this.lblStrikeRange.Name = "lblStrikeRange";
            this.lblStrikeRange.Size = new System.Drawing.Size(69, 13);
            this.lblStrikeRange.TabIndex = 5;
            this.lblStrikeRange.Text = "Strike Range";
            // 
            // txtPriceInterval
            // 
            this.txtPriceInterval.Location = new System.Drawing.Point(253, 285);
            this.txtPriceInterval.Name = "txtPriceInterval";
            this.txtPriceInterval.Size = new System.Drawing.Size(100, 20);
            this.txtPriceInterval.TabIndex = 7;
            this.txtPriceInterval.Text = "0";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(250, 269);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(69, 13);
            this.label1.TabIndex = 6;
            this.label1.Text = "Price Interval";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(9, 269);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(66, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Price Range";
            // 
            // txtPriceStart
            // 
            this.txtPriceStart.Location = new System.Drawing.Point(12, 285);
            this.txtPriceStart.Name = "txtPriceStart";
            this.txtPriceStart.Size = new System.Drawing.Size(100, 20);
            this.txtPriceStart.TabIndex = 3;
            this.txtPriceStart.Text = "0";
            // 
            // txtPriceEnd
            // 
            this.txtPriceEnd.Location = new System.Drawing.Point(115, 285);
            this.txtPriceEnd.Name = "txtPriceEnd";
            this.txtPriceEnd.Size = new System.Drawing.Size(100, 20);
            this.txtPriceEnd.TabIndex = 4;
            this.txtPriceEnd.Text = "0";
            // 
            // btnPreview
            // 
            this.btnPreview.Location = new System.Drawing.Point(227, 356);
            this.btnPreview.Name = "btnPreview";
            this.btnPreview.Size = new System.Drawing.Size(75, 23);
            this.btnPreview.TabIndex = 10;
            this.btnPreview.Text = "Preview";
            this.btnPreview.UseVisualStyleBackColor = true;
            this.btnPreview.Click += new System.EventHandler(this.btnPreview_Click);
            // 
            // btnPrint
            // 
            this.btnPrint.Location = new System.Drawing.Point(308, 356);
            this.btnPrint.Name = "btnPrint";
            this.btnPrint.Size = new System.Drawing.Size(75, 23);
            this.btnPrint.TabIndex = 11;
            this.btnPrint.Text = "Print";
            this.btnPrint.UseVisualStyleBackColor = true;
            this.btnPrint.Click += new System.EventHandler(this.btnPrint_Click);
            // 
            // printDialog
            // 
            this.printDialog.UseEXDialog = true;
            // 
            // printPreviewDialog
            // 
            this.printPreviewDialog.AutoScrollMargin = new System.Drawing.Size(0, 0);
            this.printPreviewDialog.AutoScrollMinSize = new System.Drawing.Size(0, 0);
            this.printPreviewDialog.ClientSize = new System.Drawing.Size(400, 300);
            this.printPreviewDialog.Enabled = true;
            this.printPreviewDialog.Icon = ((System.Drawing.Icon)(resources.GetObject("printPreviewDialog.Icon")));
            this.printPreviewDialog.Name = "printPreviewDialog";
            this.printPreviewDialog.Visible = false;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.rbLandscape);
            this.panel1.Controls.Add(this.rbPortrait);
            this.panel1.Location = new System.Drawing.Point(127, 339);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(87, 46);
            this.panel1.TabIndex = 12;
            // 
            // rbLandscape
            // 
            this.rbLandscape.AutoSize = true;
            this.rbLandscape.Location = new System.Drawing.Point(4, 26);
            this.rbLandscape.Name = "rbLandscape";
            this.rbLandscape.Size = new System.Drawing.Size(78, 17);
            this.rbLandscape.TabIndex = 1;
            this.rbLandscape.Text = "Landscape";
            this.rbLandscape.UseVisualStyleBackColor = true;
            // 
            // rbPortrait
            // 
            this.rbPortrait.AutoSize = true;
            this.rbPortrait.Checked = true;
            this.rbPortrait.Location = new System.Drawing.Point(4, 4);
            this.rbPortrait.Name = "rbPortrait";
            this.rbPortrait.Size = new System.Drawing.Size(58, 17);
            this.rbPortrait.TabIndex = 0;
            this.rbPortrait.TabStop = true;
            this.rbPortrait.Text = "Portrait";
            this.rbPortrait.UseVisualStyleBackColor = true;
            // 
            // DataGridView
            // 
            this.DataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
            this.DataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DataGridView.Location = new System.Drawing.Point(96, 63);
            this.DataGridView.Name = "DataGridView";
            this.DataGridView.Size = new System.Drawing.Size(77, 46);
            this.DataGridView.TabIndex = 12;
            this.DataGridView.Visible = false;
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.Color.Gainsboro;
            this.panel2.Controls.Add(this.instrumentPicker);
            this.panel2.Controls.Add(this.txtPriceEnd);
            this.panel2.Controls.Add(this.DataGridView);
            this.panel2.Controls.Add(this.txtStrikeInterval);
            this.panel2.Controls.Add(this.lblStrikeRange);
            this.panel2.Controls.Add(this.txtPriceInterval);
            this.panel2.Controls.Add(this.chkCalls);
            this.panel2.Controls.Add(this.lblStrikeInterval);
            this.panel2.Controls.Add(this.chkPuts);
            this.panel2.Controls.Add(this.panel1);
            this.panel2.Controls.Add(this.btnPreview);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.txtStrikeStart);
            this.panel2.Controls.Add(this.txtPriceStart);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Controls.Add(this.btnPrint);
            this.panel2.Controls.Add(this.txtStrikeEnd);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Left;
            this.panel2.Location = new System.Drawing.Point(10, 10);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(391, 391);
            this.panel2.TabIndex = 13;
            // 
            // panel3
            // 
            this.panel3.BackColor = System.Drawing.Color.Gainsboro;
            this.panel3.Controls.Add(this.label4);
            this.panel3.Controls.Add(this.label3);
            this.panel3.Controls.Add(this.nudUp);
            this.panel3.Controls.Add(this.nudDown);
            this.panel3.Controls.Add(this.btnSkew);
            this.panel3.Controls.Add(this.btnSyncToSettlement);
            this.panel3.Controls.Add(this.dgvVols);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel3.Location = new System.Drawing.Point(410, 10);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(387, 391);
            this.panel3.TabIndex = 14;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(320, 343);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(21, 13);
            this.label4.TabIndex = 6;
            this.label4.Text = "Up";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(10, 343);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(35, 13);
            this.label3.TabIndex = 5;
            this.label3.Text = "Down";
            // 
            // nudUp
            // 
            this.nudUp.DecimalPlaces = 2;
            this.nudUp.Increment = new decimal(new int[] {
            25,
            0,
            0,
            131072});
            this.nudUp.Location = new System.Drawing.Point(323, 359);
            this.nudUp.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudUp.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            -2147483648});
            this.nudUp.Name = "nudUp";
            this.nudUp.Size = new System.Drawing.Size(51, 20);
            this.nudUp.TabIndex = 4;
            // 
            // nudDown
            // 
            this.nudDown.DecimalPlaces = 2;
            this.nudDown.Increment = new decimal(new int[] {
            25,
            0,
            0,
            131072});
            this.nudDown.Location = new System.Drawing.Point(13, 359);
            this.nudDown.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudDown.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            -2147483648});
            this.nudDown.Name = "nudDown";
            this.nudDown.Size = new System.Drawing.Size(51, 20);
            this.nudDown.TabIndex = 3;
            // 
            // btnSkew
            // 
            this.btnSkew.Location = new System.Drawing.Point(70, 356);
            this.btnSkew.Name = "btnSkew";
            this.btnSkew.Size = new System.Drawing.Size(247, 23);
            this.btnSkew.TabIndex = 2;
            this.btnSkew.Text = "Skew from:";
            this.btnSkew.UseVisualStyleBackColor = true;
            this.btnSkew.Click += new System.EventHandler(this.btnSkew_Click);
            // 
            // btnSyncToSettlement
            // 
            this.btnSyncToSettlement.Location = new System.Drawing.Point(3, 311);
            this.btnSyncToSettlement.Name = "btnSyncToSettlement";
            this.btnSyncToSettlement.Size = new System.Drawing.Size(381, 23);
            this.btnSyncToSettlement.TabIndex = 1;
            this.btnSyncToSettlement.Text = "Sync to Settlement";
            this.btnSyncToSettlement.UseVisualStyleBackColor = true;
            this.btnSyncToSettlement.Click += new System.EventHandler(this.btnSyncToSettlement_Click);
            // 
            // dgvVols
            // 
            this.dgvVols.AllowUserToResizeRows = false;
            this.dgvVols.AutoGenerateColumns = false;
            this.dgvVols.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvVols.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.descriptionDataGridViewTextBoxColumn,
            this.volatilityDataGridViewTextBoxColumn});
            this.dgvVols.DataSource = this.volatilityDataItemBindingSource;
            this.dgvVols.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
            this.dgvVols.Location = new System.Drawing.Point(0, 0);
            this.dgvVols.Name = "dgvVols";
            this.dgvVols.RowHeadersVisible = false;
            this.dgvVols.Size = new System.Drawing.Size(387, 305);
            this.dgvVols.TabIndex = 0;
            this.dgvVols.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvVols_CellClick);
            this.dgvVols.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dgvVols_CellFormatting);
            // 
            // descriptionDataGridViewTextBoxColumn
            // 
            this.descriptionDataGridViewTextBoxColumn.DataPropertyName = "Description";
            this.descriptionDataGridViewTextBoxColumn.HeaderText = "Description";
            this.descriptionDataGridViewTextBoxColumn.Name = "descriptionDataGridViewTextBoxColumn";
            this.descriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.descriptionDataGridViewTextBoxColumn.Width = 180;
            // 
            // volatilityDataGridViewTextBoxColumn
            // 
            this.volatilityDataGridViewTextBoxColumn.DataPropertyName = "Volatility";
            dataGridViewCellStyle1.Format = "N3";
            this.volatilityDataGridViewTextBoxColumn.DefaultCellStyle = dataGridViewCellStyle1;
            this.volatilityDataGridViewTextBoxColumn.HeaderText = "Volatility";
            this.volatilityDataGridViewTextBoxColumn.Maximum = new decimal(new int[] {
            -1,
            -1,
            -1,
            0});
            this.volatilityDataGridViewTextBoxColumn.Name = "volatilityDataGridViewTextBoxColumn";
            this.volatilityDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.volatilityDataGridViewTextBoxColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // volatilityDataItemBindingSource
            // 
            this.volatilityDataItemBindingSource.DataSource = typeof(BRINENOR.GK3.Forms.VolatilityDataItem);
            // 
            // OptionsSheetForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.ClientSize = new System.Drawing.Size(807, 411);
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.panel2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.Name = "OptionsSheetForm";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Text = "Options Sheet Printer";
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DataGridView)).EndInit();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudUp)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvVols)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.volatilityDataItemBindingSource)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        private BRINENOR.GK3.Controls.InstrumentPicker instrumentPicker;
        private System.Windows.Forms.TextBox txtStrikeEnd;
        private System.Windows.Forms.TextBox txtStrikeStart;
        private System.Windows.Forms.CheckBox chkCalls;
        private System.Windows.Forms.CheckBox chkPuts;
        private System.Windows.Forms.TextBox txtStrikeInterval;
        private System.Windows.Forms.Label lblStrikeInterval;
        private System.Windows.Forms.Label lblStrikeRange;
        private System.Windows.Forms.TextBox txtPriceInterval;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtPriceStart;
        private System.Windows.Forms.TextBox txtPriceEnd;
        private System.Windows.Forms.Button btnPreview;
        private System.Windows.Forms.Button btnPrint;
        private System.Drawing.Printing.PrintDocument printDocument;
        private System.Windows.Forms.PrintDialog printDialog;
        private System.Windows.Forms.PrintPreviewDialog printPreviewDialog;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.RadioButton rbLandscape;
        private System.Windows.Forms.RadioButton rbPortrait;
        private System.Windows.Forms.DataGridView DataGridView;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.DataGridView dgvVols;
        private System.Windows.Forms.BindingSource volatilityDataItemBindingSource;
        private System.Windows.Forms.NumericUpDown nudUp;
        private System.Windows.Forms.NumericUpDown nudDown;
        private System.Windows.Forms.Button btnSkew;
        private System.Windows.Forms.Button btnSyncToSettlement;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.DataGridViewTextBoxColumn descriptionDataGridViewTextBoxColumn;
        private Controls.DataGridViewNumericUpDownColumn volatilityDataGridViewTextBoxColumn;
    }
}
