using System.ComponentModel;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;

namespace BRINENOR.GK3.Forms
{
    partial class VolatilityEditForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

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
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea1 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend1 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series1 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Series series2 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Series series3 = new System.Windows.Forms.DataVisualization.Charting.Series();
            this.volatilityEditOrderBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.tmrUpdater = new System.Windows.Forms.Timer(this.components);
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.pnlLeft = new System.Windows.Forms.Panel();
            this.dgvStrategies = new System.Windows.Forms.DataGridView();
            this.nameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.volatilityPercentDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.theoPriceDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.marketPriceDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.panel8 = new System.Windows.Forms.Panel();
            this.nudNudgeIncrement = new System.Windows.Forms.NumericUpDown();
            this.label6 = new System.Windows.Forms.Label();
            this.nudVolEdit = new System.Windows.Forms.NumericUpDown();
            this.pnlLeftTop = new System.Windows.Forms.Panel();
            this.lblShow = new System.Windows.Forms.Label();
            this.cmbShow = new System.Windows.Forms.ComboBox();
            this.panel7 = new System.Windows.Forms.Panel();
            this.label5 = new System.Windows.Forms.Label();
            this.nudOffset = new System.Windows.Forms.NumericUpDown();
            this.btnSync = new System.Windows.Forms.Button();
            this.chrtVolatilityChart = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.cmbDummy = new System.Windows.Forms.ComboBox();
            this.pnlBottom = new System.Windows.Forms.Panel();
            this.chkExponential = new System.Windows.Forms.CheckBox();
            this.nudUp = new System.Windows.Forms.NumericUpDown();
            this.nudDown = new System.Windows.Forms.NumericUpDown();
            this.btnSkew = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.chkImpliedVol = new System.Windows.Forms.CheckBox();
            this.panel3 = new System.Windows.Forms.Panel();
            this.btnClose = new System.Windows.Forms.Button();
            this.btnCommit = new System.Windows.Forms.Button();
            this.pnlTop = new System.Windows.Forms.Panel();
            this.panel6 = new System.Windows.Forms.Panel();
            this.lblStrategy = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.panel5 = new System.Windows.Forms.Panel();
            this.lblSide = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.panel4 = new System.Windows.Forms.Panel();
            this.lblVolatility = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.panel2 = new System.Windows.Forms.Panel();
            this.lblPrice = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.volatilityEditOrderBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.pnlLeft.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvStrategies)).BeginInit();
            this.panel8.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudNudgeIncrement)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudVolEdit)).BeginInit();
            this.pnlLeftTop.SuspendLayout();
            this.panel7.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudOffset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.chrtVolatilityChart)).BeginInit();
            this.pnlBottom.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudUp)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudDown)).BeginInit();
            this.panel1.SuspendLayout();
            this.panel3.SuspendLayout();
            this.pnlTop.SuspendLayout();
            this.panel6.SuspendLayout();
            this.panel5.SuspendLayout();
            this.panel4.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // volatilityEditOrderBindingSource
            // 
            this.volatilityEditOrderBindingSource.DataSource = typeof(BRINENOR.GK3.Forms.VolatilityEditForm.VolatilityEditOrder);
            // 
            // tmrUpdater
            // 
            this.tmrUpdater.Interval = 17;
            this.tmrUpdater.Tick += new System.EventHandler(this.tmrUpdater_Tick);
            // 
            // splitContainer1
            // 
            this.splitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(10, 10);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.pnlLeft);
            this.splitContainer1.Panel1.Controls.Add(this.pnlLeftTop);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.chrtVolatilityChart);
            this.splitContainer1.Panel2.Controls.Add(this.cmbDummy);
            this.splitContainer1.Panel2.Controls.Add(this.pnlBottom);
            this.splitContainer1.Panel2.Controls.Add(this.pnlTop);
            this.splitContainer1.Size = new System.Drawing.Size(1196, 478);
            this.splitContainer1.SplitterDistance = 305;
            this.splitContainer1.TabIndex = 0;
            // 
            // pnlLeft
            // 
            this.pnlLeft.Controls.Add(this.dgvStrategies);
            this.pnlLeft.Controls.Add(this.panel8);
            this.pnlLeft.Controls.Add(this.nudVolEdit);
            this.pnlLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlLeft.Location = new System.Drawing.Point(0, 51);
            this.pnlLeft.Name = "pnlLeft";
            this.pnlLeft.Size = new System.Drawing.Size(303, 425);
            this.pnlLeft.TabIndex = 5;
            // 
            // dgvStrategies
            // 
            this.dgvStrategies.AllowUserToAddRows = false;
            this.dgvStrategies.AllowUserToDeleteRows = false;
            this.dgvStrategies.AllowUserToResizeRows = false;
            this.dgvStrategies.AutoGenerateColumns = false;
            this.dgvStrategies.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvStrategies.BackgroundColor = System.Drawing.Color.Gainsboro;
            this.dgvStrategies.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvStrategies.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.nameDataGridViewTextBoxColumn,
            this.volatilityPercentDataGridViewTextBoxColumn,
            this.theoPriceDataGridViewTextBoxColumn,
            this.marketPriceDataGridViewTextBoxColumn});
            this.dgvStrategies.DataSource = this.volatilityEditOrderBindingSource;
            this.dgvStrategies.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgvStrategies.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dgvStrategies.Location = new System.Drawing.Point(0, 0);
            this.dgvStrategies.Name = "dgvStrategies";
            this.dgvStrategies.RowHeadersVisible = false;
            this.dgvStrategies.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgvStrategies.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvStrategies.Size = new System.Drawing.Size(303, 388);
            this.dgvStrategies.TabIndex = 2;
            this.dgvStrategies.DataMemberChanged += new System.EventHandler(this.dgvStrategies_DataMemberChanged);
            this.dgvStrategies.DataSourceChanged += new System.EventHandler(this.dgvStrategies_DataSourceChanged);
            this.dgvStrategies.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvStrategies_CellEndEdit);
            this.dgvStrategies.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dgvStrategies_CellFormatting);
            this.dgvStrategies.CellMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgvStrategies_CellMouseClick);
            this.dgvStrategies.CellValidating += new System.Windows.Forms.DataGridViewCellValidatingEventHandler(this.dgvStrategies_CellValidating);
            this.dgvStrategies.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgvStrategies_ColumnHeaderMouseClick);
            this.dgvStrategies.Scroll += new System.Windows.Forms.ScrollEventHandler(this.dgvStrategies_Scroll);
            this.dgvStrategies.SelectionChanged += new System.EventHandler(this.dgvStrategies_SelectionChanged);
            // 
            // nameDataGridViewTextBoxColumn
            // 
            this.nameDataGridViewTextBoxColumn.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn.HeaderText = "Name";
            this.nameDataGridViewTextBoxColumn.Name = "nameDataGridViewTextBoxColumn";
            this.nameDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // volatilityPercentDataGridViewTextBoxColumn
            // 
            this.volatilityPercentDataGridViewTextBoxColumn.DataPropertyName = "VolatilityPercent";
            dataGridViewCellStyle1.Format = "N3";
            this.volatilityPercentDataGridViewTextBoxColumn.DefaultCellStyle = dataGridViewCellStyle1;
            this.volatilityPercentDataGridViewTextBoxColumn.HeaderText = "Volatility";
            this.volatilityPercentDataGridViewTextBoxColumn.Name = "volatilityPercentDataGridViewTextBoxColumn";
            this.volatilityPercentDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            // 
            // theoPriceDataGridViewTextBoxColumn
            // 
            this.theoPriceDataGridViewTextBoxColumn.DataPropertyName = "TheoPrice";
            this.theoPriceDataGridViewTextBoxColumn.HeaderText = "Theo Prc";
            this.theoPriceDataGridViewTextBoxColumn.Name = "theoPriceDataGridViewTextBoxColumn";
            this.theoPriceDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // marketPriceDataGridViewTextBoxColumn
            // 
            this.marketPriceDataGridViewTextBoxColumn.DataPropertyName = "MarketPrice";
            this.marketPriceDataGridViewTextBoxColumn.HeaderText = "MKT Prc";
            this.marketPriceDataGridViewTextBoxColumn.Name = "marketPriceDataGridViewTextBoxColumn";
            this.marketPriceDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // panel8
            // 
            this.panel8.Controls.Add(this.nudNudgeIncrement);
            this.panel8.Controls.Add(this.label6);
            this.panel8.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel8.Location = new System.Drawing.Point(0, 388);
            this.panel8.Name = "panel8";
            this.panel8.Size = new System.Drawing.Size(303, 37);
            this.panel8.TabIndex = 5;
            // 
            // nudNudgeIncrement
            // 
            this.nudNudgeIncrement.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.nudNudgeIncrement.DecimalPlaces = 2;
            this.nudNudgeIncrement.Increment = new decimal(new int[] {
            1,
            0,
            0,
            131072});
            this.nudNudgeIncrement.Location = new System.Drawing.Point(256, 9);
            this.nudNudgeIncrement.Name = "nudNudgeIncrement";
            this.nudNudgeIncrement.Size = new System.Drawing.Size(43, 20);
            this.nudNudgeIncrement.TabIndex = 3;
            this.nudNudgeIncrement.Value = new decimal(new int[] {
            25,
            0,
            0,
            131072});
            this.nudNudgeIncrement.ValueChanged += new System.EventHandler(this.nudNudgeIncrement_ValueChanged);
            // 
            // label6
            // 
            this.label6.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.label6.AutoSize = true;
            this.label6.ForeColor = System.Drawing.Color.White;
            this.label6.Location = new System.Drawing.Point(161, 12);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(89, 13);
            this.label6.TabIndex = 2;
            this.label6.Text = "Nudge Increment";
            // 
            // nudVolEdit
            // 
            this.nudVolEdit.DecimalPlaces = 3;
            this.nudVolEdit.Increment = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.nudVolEdit.Location = new System.Drawing.Point(60, 103);
            this.nudVolEdit.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudVolEdit.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            -2147483648});
            this.nudVolEdit.Name = "nudVolEdit";
            this.nudVolEdit.Size = new System.Drawing.Size(120, 20);
            this.nudVolEdit.TabIndex = 4;
            this.nudVolEdit.Visible = false;
            this.nudVolEdit.KeyDown += new System.Windows.Forms.KeyEventHandler(this.nudVolEdit_KeyDown);
            this.nudVolEdit.Leave += new System.EventHandler(this.nudVolEdit_Leave);
            // 
            // pnlLeftTop
            // 
            this.pnlLeftTop.Controls.Add(this.lblShow);
            this.pnlLeftTop.Controls.Add(this.cmbShow);
            this.pnlLeftTop.Controls.Add(this.panel7);
            this.pnlLeftTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlLeftTop.Location = new System.Drawing.Point(0, 0);
            this.pnlLeftTop.Name = "pnlLeftTop";
            this.pnlLeftTop.Size = new System.Drawing.Size(303, 51);
            this.pnlLeftTop.TabIndex = 1;
            // 
            // lblShow
            // 
            this.lblShow.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.lblShow.AutoSize = true;
            this.lblShow.ForeColor = System.Drawing.Color.White;
            this.lblShow.Location = new System.Drawing.Point(3, 19);
            this.lblShow.Name = "lblShow";
            this.lblShow.Size = new System.Drawing.Size(34, 13);
            this.lblShow.TabIndex = 1;
            this.lblShow.Text = "Show";
            // 
            // cmbShow
            // 
            this.cmbShow.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.cmbShow.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbShow.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmbShow.FormattingEnabled = true;
            this.cmbShow.Location = new System.Drawing.Point(43, 16);
            this.cmbShow.Name = "cmbShow";
            this.cmbShow.Size = new System.Drawing.Size(75, 21);
            this.cmbShow.TabIndex = 0;
            this.cmbShow.SelectedIndexChanged += new System.EventHandler(this.cmbShow_SelectedIndexChanged);
            // 
            // panel7
            // 
            this.panel7.Controls.Add(this.label5);
            this.panel7.Controls.Add(this.nudOffset);
            this.panel7.Controls.Add(this.btnSync);
            this.panel7.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel7.Location = new System.Drawing.Point(124, 0);
            this.panel7.Name = "panel7";
            this.panel7.Size = new System.Drawing.Size(179, 51);
            this.panel7.TabIndex = 0;
            // 
            // label5
            // 
            this.label5.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.label5.AutoSize = true;
            this.label5.ForeColor = System.Drawing.Color.White;
            this.label5.Location = new System.Drawing.Point(125, 1);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(35, 13);
            this.label5.TabIndex = 6;
            this.label5.Text = "Offset";
            // 
            // nudOffset
            // 
            this.nudOffset.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.nudOffset.DecimalPlaces = 2;
            this.nudOffset.Increment = new decimal(new int[] {
            25,
            0,
            0,
            131072});
            this.nudOffset.Location = new System.Drawing.Point(125, 17);
            this.nudOffset.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudOffset.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            -2147483648});
            this.nudOffset.Name = "nudOffset";
            this.nudOffset.Size = new System.Drawing.Size(50, 20);
            this.nudOffset.TabIndex = 5;
            // 
            // btnSync
            // 
            this.btnSync.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.btnSync.Enabled = false;
            this.btnSync.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnSync.Location = new System.Drawing.Point(3, 15);
            this.btnSync.Name = "btnSync";
            this.btnSync.Size = new System.Drawing.Size(116, 23);
            this.btnSync.TabIndex = 4;
            this.btnSync.Text = "Sync To Implied Vol";
            this.btnSync.UseVisualStyleBackColor = true;
            this.btnSync.Click += new System.EventHandler(this.btnSync_Click);
            // 
            // chrtVolatilityChart
            // 
            chartArea1.AxisX.Interval = 1D;
            chartArea1.AxisX.LabelAutoFitStyle = ((System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles)(((((((System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.IncreaseFont | System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.DecreaseFont) 
            | System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.StaggeredLabels) 
            | System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.LabelsAngleStep30) 
            | System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.LabelsAngleStep45) 
            | System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.LabelsAngleStep90) 
            | System.Windows.Forms.DataVisualization.Charting.LabelAutoFitStyles.WordWrap)));
            chartArea1.AxisX.Title = "Strategies";
            chartArea1.AxisY.Interval = 0.001D;
            chartArea1.AxisY.LabelStyle.Interval = 0D;
            chartArea1.AxisY.MajorGrid.Interval = 0D;
            chartArea1.AxisY.MajorTickMark.Enabled = false;
            chartArea1.AxisY.Title = "Volatility";
            chartArea1.CursorY.Interval = 0.001D;
            chartArea1.Name = "ChartArea";
            chartArea1.Position.Auto = false;
            chartArea1.Position.Height = 89F;
            chartArea1.Position.Width = 100F;
            chartArea1.Position.Y = 11F;
            chartArea1.ShadowColor = System.Drawing.Color.Black;
            chartArea1.ShadowOffset = 2;
            this.chrtVolatilityChart.ChartAreas.Add(chartArea1);
            this.chrtVolatilityChart.Dock = System.Windows.Forms.DockStyle.Fill;
            legend1.Alignment = System.Drawing.StringAlignment.Far;
            legend1.BackColor = System.Drawing.Color.Gainsboro;
            legend1.BackGradientStyle = System.Windows.Forms.DataVisualization.Charting.GradientStyle.LeftRight;
            legend1.BackSecondaryColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(240)))), ((int)(((byte)(240)))));
            legend1.BorderColor = System.Drawing.Color.Gainsboro;
            legend1.Docking = System.Windows.Forms.DataVisualization.Charting.Docking.Top;
            legend1.InterlacedRows = true;
            legend1.LegendStyle = System.Windows.Forms.DataVisualization.Charting.LegendStyle.Row;
            legend1.Name = "Legend";
            legend1.ShadowColor = System.Drawing.Color.Black;
            legend1.ShadowOffset = 2;
            legend1.TableStyle = System.Windows.Forms.DataVisualization.Charting.LegendTableStyle.Wide;
            this.chrtVolatilityChart.Legends.Add(legend1);
            this.chrtVolatilityChart.Location = new System.Drawing.Point(0, 51);
            this.chrtVolatilityChart.Name = "chrtVolatilityChart";
            this.chrtVolatilityChart.Palette = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Bright;
            series1.ChartArea = "ChartArea";
            series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Point;
            series1.Legend = "Legend";
            series1.Name = "TestSeries1";
            series2.ChartArea = "ChartArea";
            series2.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Point;
            series2.Legend = "Legend";
            series2.Name = "TestSeries2";
            series3.ChartArea = "ChartArea";
            series3.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Point;
            series3.Legend = "Legend";
            series3.Name = "TestSeries3";
            this.chrtVolatilityChart.Series.Add(series1);
            this.chrtVolatilityChart.Series.Add(series2);
            this.chrtVolatilityChart.Series.Add(series3);
            this.chrtVolatilityChart.Size = new System.Drawing.Size(885, 388);
            this.chrtVolatilityChart.TabIndex = 2;
            this.chrtVolatilityChart.TextAntiAliasingQuality = System.Windows.Forms.DataVisualization.Charting.TextAntiAliasingQuality.SystemDefault;
            this.chrtVolatilityChart.Click += new System.EventHandler(this.chrtVolatilityChart_Click);
            this.chrtVolatilityChart.MouseDown += new System.Windows.Forms.MouseEventHandler(this.chrtVolatilityChart_MouseDown);
            this.chrtVolatilityChart.MouseMove += new System.Windows.Forms.MouseEventHandler(this.chrtVolatilityChart_MouseMove);
            this.chrtVolatilityChart.MouseUp += new System.Windows.Forms.MouseEventHandler(this.chrtVolatilityChart_MouseUp);
            // 
            // cmbDummy
            // 
            this.cmbDummy.FormattingEnabled = true;
            this.cmbDummy.Location = new System.Drawing.Point(363, 97);
            this.cmbDummy.Name = "cmbDummy";
            this.cmbDummy.Size = new System.Drawing.Size(121, 21);
            this.cmbDummy.TabIndex = 1;
            // 
            // pnlBottom
            // 
            this.pnlBottom.Controls.Add(this.chkExponential);
            this.pnlBottom.Controls.Add(this.nudUp);
            this.pnlBottom.Controls.Add(this.nudDown);
            this.pnlBottom.Controls.Add(this.btnSkew);
            this.pnlBottom.Controls.Add(this.panel1);
            this.pnlBottom.Controls.Add(this.panel3);
            this.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.pnlBottom.Location = new System.Drawing.Point(0, 439);
            this.pnlBottom.Name = "pnlBottom";
            this.pnlBottom.Size = new System.Drawing.Size(885, 37);
            this.pnlBottom.TabIndex = 1;
            // 
            // chkExponential
            // 
            this.chkExponential.AutoSize = true;
            this.chkExponential.ForeColor = System.Drawing.Color.White;
            this.chkExponential.Location = new System.Drawing.Point(564, 8);
            this.chkExponential.Name = "chkExponential";
            this.chkExponential.Size = new System.Drawing.Size(111, 17);
            this.chkExponential.TabIndex = 8;
            this.chkExponential.Text = "Exponential Skew";
            this.chkExponential.UseVisualStyleBackColor = true;
            // 
            // nudUp
            // 
            this.nudUp.DecimalPlaces = 2;
            this.nudUp.Increment = new decimal(new int[] {
            25,
            0,
            0,
            131072});
            this.nudUp.Location = new System.Drawing.Point(490, 7);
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
            this.nudUp.Size = new System.Drawing.Size(52, 20);
            this.nudUp.TabIndex = 7;
            // 
            // nudDown
            // 
            this.nudDown.DecimalPlaces = 2;
            this.nudDown.Increment = new decimal(new int[] {
            25,
            0,
            0,
            131072});
            this.nudDown.Location = new System.Drawing.Point(207, 8);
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
            this.nudDown.Size = new System.Drawing.Size(52, 20);
            this.nudDown.TabIndex = 6;
            // 
            // btnSkew
            // 
            this.btnSkew.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnSkew.Location = new System.Drawing.Point(265, 6);
            this.btnSkew.Name = "btnSkew";
            this.btnSkew.Size = new System.Drawing.Size(219, 23);
            this.btnSkew.TabIndex = 5;
            this.btnSkew.Text = "Skew from:";
            this.btnSkew.UseVisualStyleBackColor = true;
            this.btnSkew.Click += new System.EventHandler(this.btnSkew_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.chkImpliedVol);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Left;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(200, 37);
            this.panel1.TabIndex = 3;
            // 
            // chkImpliedVol
            // 
            this.chkImpliedVol.AutoSize = true;
            this.chkImpliedVol.ForeColor = System.Drawing.SystemColors.Control;
            this.chkImpliedVol.Location = new System.Drawing.Point(30, 10);
            this.chkImpliedVol.Name = "chkImpliedVol";
            this.chkImpliedVol.Size = new System.Drawing.Size(130, 17);
            this.chkImpliedVol.TabIndex = 0;
            this.chkImpliedVol.Text = "Show Implied Volatility";
            this.chkImpliedVol.UseVisualStyleBackColor = true;
            this.chkImpliedVol.CheckedChanged += new System.EventHandler(this.chkImpliedVol_CheckedChanged);
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.btnClose);
            this.panel3.Controls.Add(this.btnCommit);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel3.Location = new System.Drawing.Point(681, 0);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(204, 37);
            this.panel3.TabIndex = 2;
            // 
            // btnClose
            // 
            this.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnClose.Location = new System.Drawing.Point(122, 6);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 23);
            this.btnClose.TabIndex = 0;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // btnCommit
            // 
            this.btnCommit.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.btnCommit.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnCommit.Location = new System.Drawing.Point(9, 6);
            this.btnCommit.Name = "btnCommit";
            this.btnCommit.Size = new System.Drawing.Size(107, 23);
            this.btnCommit.TabIndex = 1;
            this.btnCommit.Text = "Commit Changes";
            this.btnCommit.UseVisualStyleBackColor = true;
            this.btnCommit.Click += new System.EventHandler(this.btnCommit_Click);
            // 
            // pnlTop
            // 
            this.pnlTop.Controls.Add(this.panel6);
            this.pnlTop.Controls.Add(this.panel5);
            this.pnlTop.Controls.Add(this.panel4);
            this.pnlTop.Controls.Add(this.panel2);
            this.pnlTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlTop.Location = new System.Drawing.Point(0, 0);
            this.pnlTop.Name = "pnlTop";
            this.pnlTop.Size = new System.Drawing.Size(885, 51);
            this.pnlTop.TabIndex = 0;
            // 
            // panel6
            // 
            this.panel6.Controls.Add(this.lblStrategy);
            this.panel6.Controls.Add(this.label3);
            this.panel6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel6.Location = new System.Drawing.Point(0, 0);
            this.panel6.Name = "panel6";
            this.panel6.Size = new System.Drawing.Size(438, 51);
            this.panel6.TabIndex = 3;
            // 
            // lblStrategy
            // 
            this.lblStrategy.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblStrategy.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStrategy.ForeColor = System.Drawing.SystemColors.Control;
            this.lblStrategy.Location = new System.Drawing.Point(57, 0);
            this.lblStrategy.Name = "lblStrategy";
            this.lblStrategy.Size = new System.Drawing.Size(381, 51);
            this.lblStrategy.TabIndex = 5;
            this.lblStrategy.Text = "lblStrategy";
            this.lblStrategy.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label3
            // 
            this.label3.Dock = System.Windows.Forms.DockStyle.Left;
            this.label3.ForeColor = System.Drawing.SystemColors.Control;
            this.label3.Location = new System.Drawing.Point(0, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(57, 51);
            this.label3.TabIndex = 3;
            this.label3.Text = "Strategy:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // panel5
            // 
            this.panel5.Controls.Add(this.lblSide);
            this.panel5.Controls.Add(this.label2);
            this.panel5.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel5.Location = new System.Drawing.Point(438, 0);
            this.panel5.Name = "panel5";
            this.panel5.Size = new System.Drawing.Size(165, 51);
            this.panel5.TabIndex = 2;
            // 
            // lblSide
            // 
            this.lblSide.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblSide.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSide.ForeColor = System.Drawing.SystemColors.Control;
            this.lblSide.Location = new System.Drawing.Point(34, 0);
            this.lblSide.Name = "lblSide";
            this.lblSide.Size = new System.Drawing.Size(131, 51);
            this.lblSide.TabIndex = 5;
            this.lblSide.Text = "lblSide";
            this.lblSide.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label2
            // 
            this.label2.Dock = System.Windows.Forms.DockStyle.Left;
            this.label2.ForeColor = System.Drawing.SystemColors.Control;
            this.label2.Location = new System.Drawing.Point(0, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(34, 51);
            this.label2.TabIndex = 2;
            this.label2.Text = "Side:";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // panel4
            // 
            this.panel4.Controls.Add(this.lblVolatility);
            this.panel4.Controls.Add(this.label1);
            this.panel4.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel4.Location = new System.Drawing.Point(603, 0);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(131, 51);
            this.panel4.TabIndex = 1;
            // 
            // lblVolatility
            // 
            this.lblVolatility.AutoEllipsis = true;
            this.lblVolatility.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblVolatility.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVolatility.ForeColor = System.Drawing.SystemColors.Control;
            this.lblVolatility.Location = new System.Drawing.Point(50, 0);
            this.lblVolatility.Name = "lblVolatility";
            this.lblVolatility.Size = new System.Drawing.Size(81, 51);
            this.lblVolatility.TabIndex = 5;
            this.lblVolatility.Text = "lblVolatility";
            this.lblVolatility.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label1
            // 
            this.label1.Dock = System.Windows.Forms.DockStyle.Left;
            this.label1.ForeColor = System.Drawing.SystemColors.Control;
            this.label1.Location = new System.Drawing.Point(0, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(50, 51);
            this.label1.TabIndex = 1;
            this.label1.Text = "Volatility:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.lblPrice);
            this.panel2.Controls.Add(this.label4);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel2.Location = new System.Drawing.Point(734, 0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(151, 51);
            this.panel2.TabIndex = 0;
            // 
            // lblPrice
            // 
            this.lblPrice.AutoEllipsis = true;
            this.lblPrice.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblPrice.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblPrice.ForeColor = System.Drawing.SystemColors.Control;
            this.lblPrice.Location = new System.Drawing.Point(38, 0);
            this.lblPrice.Name = "lblPrice";
            this.lblPrice.Size = new System.Drawing.Size(113, 51);
            this.lblPrice.TabIndex = 5;
            this.lblPrice.Text = "lblPrice";
            this.lblPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label4
            // 
            this.label4.Dock = System.Windows.Forms.DockStyle.Left;
            this.label4.ForeColor = System.Drawing.SystemColors.Control;
            this.label4.Location = new System.Drawing.Point(0, 0);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(38, 51);
            this.label4.TabIndex = 0;
            this.label4.Text = "Price:";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // VolatilityEditForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            this.ClientSize = new System.Drawing.Size(1216, 498);
            this.Controls.Add(this.splitContainer1);
            this.KeyPreview = true;
            this.MinimumSize = new System.Drawing.Size(1232, 250);
            this.Name = "VolatilityEditForm";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Text = "Volatility Editor";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.VolatilityEditForm_FormClosing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.VolatilityEditForm_KeyDown);
            ((System.ComponentModel.ISupportInitialize)(this.volatilityEditOrderBindingSource)).EndInit();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.pnlLeft.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvStrategies)).EndInit();
            this.panel8.ResumeLayout(false);
            this.panel8.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudNudgeIncrement)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudVolEdit)).EndInit();
            this.pnlLeftTop.ResumeLayout(false);
            this.pnlLeftTop.PerformLayout();
            this.panel7.ResumeLayout(false);
            this.panel7.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudOffset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.chrtVolatilityChart)).EndInit();
            this.pnlBottom.ResumeLayout(false);
            this.pnlBottom.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudUp)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudDown)).EndInit();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.pnlTop.ResumeLayout(false);
            this.panel6.ResumeLayout(false);
            this.panel5.ResumeLayout(false);
            this.panel4.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion


        private SplitContainer splitContainer1;
        private Chart chrtVolatilityChart;
        private Panel pnlBottom;
        private Button btnCommit;
        private Button btnClose;
        private Panel pnlTop;
        private Panel panel3;
        private Panel panel1;
        private Panel panel6;
        private Label label3;
        private Panel panel5;
        private Label label2;
        private Panel panel4;
        private Label label1;
        private Panel panel2;
        private Label label4;
        private Label lblStrategy;
        private Label lblSide;
        private Label lblVolatility;
        private Label lblPrice;
        private Panel pnlLeftTop;
        private ComboBox cmbShow;
        private Panel panel7;
        private Label lblShow;
        private DataGridView dgvStrategies;
        private BindingSource volatilityEditOrderBindingSource;
        private ComboBox cmbDummy;
        private NumericUpDown nudVolEdit;
        private Panel pnlLeft;
        private CheckBox chkImpliedVol;
        private Timer tmrUpdater;
        private DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn volatilityPercentDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn theoPriceDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn marketPriceDataGridViewTextBoxColumn;
        private Button btnSync;
        private NumericUpDown nudUp;
        private NumericUpDown nudDown;
        private Button btnSkew;
        private Label label5;
        private NumericUpDown nudOffset;
        private CheckBox chkExponential;
        private Panel panel8;
        private NumericUpDown nudNudgeIncrement;
        private Label label6;
    }
}
