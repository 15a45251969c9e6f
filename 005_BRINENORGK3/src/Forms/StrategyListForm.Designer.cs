using System.Windows.Forms;
using BRINENOR.GK3.Controls;

namespace BRINENOR.GK3.Forms
{
    partial class StrategyListForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private Panel pnlOrderDude;
        private OrderEntry orderEntry1;
        private ToolStripMenuItem showOrderPanelToolStripMenuItem;
        private ToolStripMenuItem boldTextToolStripMenuItem;
        private ToolStripTextBox txtRename;
        private ToolStripMenuItem renameToolStripMenuItem;
        private MenuStrip mnuMain;
        private ToolStripMenuItem windowToolStripMenuItem;
        private ToolStripMenuItem largeTextToolStripMenuItem;
        private ToolStripMenuItem volatilityEditToolStripMenuItem;
        private ToolStripMenuItem editStrategyToolStripMenuItem;
        private ToolStripMenuItem cloneStrategyToolStripMenuItem;
        private ToolStripMenuItem deleteStrategyToolStripMenuItem;
        private BindingSource strategyListFormItemBindingSource;
        internal System.Windows.Forms.DataGridView DataGridView;
        private ToolStripMenuItem viewStrategyToolStripMenuItem;
        private ToolStripMenuItem cloneRangeToolStripMenuItem;
        private ToolStripMenuItem disableAllToolStripMenuItem;
        private ToolStripMenuItem enableAllToolStripMenuItem;
        private StatusCheckBoxColumn statusDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn instrumentDescriptionDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn strikeDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn bidQtyDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn bidDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn askDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn askQtyDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn lastDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn settleDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn changeDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn bidVolDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn theoBidQuantityDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn theoBidDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn theoAskDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn theoAskQuantityDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn askVolDataGridViewTextBoxColumn;
        private DataGridViewDragColumn reorderDataGridViewDragColumn;

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.Panel panel1;
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            this.DataGridView = new System.Windows.Forms.DataGridView();
            this.strategyListFormItemBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.pnlOrderDude = new System.Windows.Forms.Panel();
            this.orderEntry1 = new BRINENOR.GK3.Controls.OrderEntry();
            this.mnuMain = new System.Windows.Forms.MenuStrip();
            this.windowToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.renameToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.txtRename = new System.Windows.Forms.ToolStripTextBox();
            this.boldTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.largeTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.showOrderPanelToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.volatilityEditToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.editStrategyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.cloneStrategyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.cloneRangeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.deleteStrategyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.viewStrategyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.disableAllToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.enableAllToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.statusDataGridViewTextBoxColumn = new BRINENOR.GK3.Forms.StatusCheckBoxColumn();
            this.nameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.instrumentDescriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.strikeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.bidQtyDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.bidDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.askDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.askQtyDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lastDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.settleDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.changeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.bidVolDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.theoBidQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.theoBidDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.theoAskDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.theoAskQuantityDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.askVolDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.reorderDataGridViewDragColumn = new BRINENOR.GK3.Controls.DataGridViewDragColumn();
            panel1 = new System.Windows.Forms.Panel();
            panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DataGridView)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.strategyListFormItemBindingSource)).BeginInit();
            this.pnlOrderDude.SuspendLayout();
            this.mnuMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            panel1.Controls.Add(this.DataGridView);
            panel1.Controls.Add(this.pnlOrderDude);
            panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            panel1.Location = new System.Drawing.Point(0, 24);
            panel1.Name = "panel1";
            panel1.Padding = new System.Windows.Forms.Padding(10, 10, 10, 0);
            panel1.Size = new System.Drawing.Size(1176, 488);
            panel1.TabIndex = 2009;
            // 
            // DataGridView
            // 
            this.DataGridView.AllowDrop = true;
            this.DataGridView.AllowUserToAddRows = false;
            this.DataGridView.AllowUserToDeleteRows = false;
            this.DataGridView.AllowUserToResizeRows = false;
            this.DataGridView.AutoGenerateColumns = false;
            this.DataGridView.BackgroundColor = System.Drawing.Color.Gainsboro;
            this.DataGridView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.DataGridView.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.DataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DataGridView.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.statusDataGridViewTextBoxColumn,
            this.nameDataGridViewTextBoxColumn,
            this.instrumentDescriptionDataGridViewTextBoxColumn,
            this.strikeDataGridViewTextBoxColumn,
            this.bidQtyDataGridViewTextBoxColumn,
            this.bidDataGridViewTextBoxColumn,
            this.askDataGridViewTextBoxColumn,
            this.askQtyDataGridViewTextBoxColumn,
            this.lastDataGridViewTextBoxColumn,
            this.settleDataGridViewTextBoxColumn,
            this.changeDataGridViewTextBoxColumn,
            this.bidVolDataGridViewTextBoxColumn,
            this.theoBidQuantityDataGridViewTextBoxColumn,
            this.theoBidDataGridViewTextBoxColumn,
            this.theoAskDataGridViewTextBoxColumn,
            this.theoAskQuantityDataGridViewTextBoxColumn,
            this.askVolDataGridViewTextBoxColumn,
            this.reorderDataGridViewDragColumn});
            this.DataGridView.DataSource = this.strategyListFormItemBindingSource;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.DataGridView.DefaultCellStyle = dataGridViewCellStyle2;
            this.DataGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.DataGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
            this.DataGridView.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(240)))), ((int)(((byte)(240)))));
            this.DataGridView.Location = new System.Drawing.Point(10, 122);
            this.DataGridView.Name = "DataGridView";
            this.DataGridView.RowHeadersVisible = false;
            this.DataGridView.RowHeadersWidth = 24;
            this.DataGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.DataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.DataGridView.Size = new System.Drawing.Size(1156, 366);
            this.DataGridView.TabIndex = 2008;
            this.DataGridView.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DataGridView_CellClick);
            this.DataGridView.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DataGridView_CellContentClick);
            this.DataGridView.CellContextMenuStripNeeded += new System.Windows.Forms.DataGridViewCellContextMenuStripNeededEventHandler(this.DataGridView_CellContextMenuStripNeeded);
            this.DataGridView.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DataGridView_CellDoubleClick);
            this.DataGridView.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.DataGridView_CellFormatting);
            this.DataGridView.DataError += new System.Windows.Forms.DataGridViewDataErrorEventHandler(this.DataGridView_DataError);
            this.DataGridView.SelectionChanged += new System.EventHandler(this.DataGridView_SelectionChanged);
            this.DataGridView.DragDrop += new System.Windows.Forms.DragEventHandler(this.DataGridView_DragDrop);
            this.DataGridView.DragOver += new System.Windows.Forms.DragEventHandler(this.DataGridView_DragOver);
            // 
            // strategyListFormItemBindingSource
            // 
            this.strategyListFormItemBindingSource.DataSource = typeof(BRINENOR.GK3.Forms.StrategyListFormItem);
            this.strategyListFormItemBindingSource.ListChanged += new System.ComponentModel.ListChangedEventHandler(this.strategyListFormItemBindingSource_ListChanged);
            // 
            // pnlOrderDude
            // 
            this.pnlOrderDude.Controls.Add(this.orderEntry1);
            this.pnlOrderDude.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlOrderDude.Location = new System.Drawing.Point(10, 10);
            this.pnlOrderDude.Name = "pnlOrderDude";
            this.pnlOrderDude.Padding = new System.Windows.Forms.Padding(0, 0, 0, 10);
            this.pnlOrderDude.Size = new System.Drawing.Size(1156, 112);
            this.pnlOrderDude.TabIndex = 2007;
            this.pnlOrderDude.Visible = false;
            // 
            // orderEntry1
            // 
            this.orderEntry1.BackColor = System.Drawing.SystemColors.ControlLight;
            this.orderEntry1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.orderEntry1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.orderEntry1.GreekModel = new System.Nullable<BRINENOR.CALRAREN.Enumeration.GreekModel>(BRINENOR.CALRAREN.Enumeration.GreekModel.BlackScholes);
            this.orderEntry1.Location = new System.Drawing.Point(0, 0);
            this.orderEntry1.Name = "orderEntry1";
            this.orderEntry1.PriceDisplayMode = BRINENOR.GK3.Enumeration.PriceDisplayMode.Native;
            this.orderEntry1.Quantity = 0;
            this.orderEntry1.Size = new System.Drawing.Size(1156, 102);
            this.orderEntry1.TabIndex = 2006;
            this.orderEntry1.PriceDisplayModeChanged += new System.EventHandler(this.orderEntry1_PriceDisplayModeChanged);
            // 
            // mnuMain
            // 
            this.mnuMain.BackColor = System.Drawing.SystemColors.ControlLight;
            this.mnuMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.windowToolStripMenuItem,
            this.volatilityEditToolStripMenuItem,
            this.editStrategyToolStripMenuItem,
            this.cloneStrategyToolStripMenuItem,
            this.cloneRangeToolStripMenuItem,
            this.deleteStrategyToolStripMenuItem,
            this.viewStrategyToolStripMenuItem,
            this.disableAllToolStripMenuItem,
            this.enableAllToolStripMenuItem});
            this.mnuMain.Location = new System.Drawing.Point(0, 0);
            this.mnuMain.Name = "mnuMain";
            this.mnuMain.Size = new System.Drawing.Size(1176, 24);
            this.mnuMain.TabIndex = 2008;
            this.mnuMain.Text = "menuStrip1";
            // 
            // windowToolStripMenuItem
            // 
            this.windowToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.renameToolStripMenuItem,
            this.boldTextToolStripMenuItem,
            this.largeTextToolStripMenuItem,
            this.showOrderPanelToolStripMenuItem});
            this.windowToolStripMenuItem.Name = "windowToolStripMenuItem";
            this.windowToolStripMenuItem.Size = new System.Drawing.Size(63, 20);
            this.windowToolStripMenuItem.Text = "Window";
            // 
            // renameToolStripMenuItem
            // 
            this.renameToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.txtRename});
            this.renameToolStripMenuItem.Name = "renameToolStripMenuItem";
            this.renameToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.renameToolStripMenuItem.Text = "Rename";
            // 
            // txtRename
            // 
            this.txtRename.Name = "txtRename";
            this.txtRename.Size = new System.Drawing.Size(100, 23);
            this.txtRename.TextChanged += new System.EventHandler(this.txtRename_TextChanged);
            // 
            // boldTextToolStripMenuItem
            // 
            this.boldTextToolStripMenuItem.CheckOnClick = true;
            this.boldTextToolStripMenuItem.Name = "boldTextToolStripMenuItem";
            this.boldTextToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.boldTextToolStripMenuItem.Text = "Bold Text";
            this.boldTextToolStripMenuItem.CheckedChanged += new System.EventHandler(this.boldTextToolStripMenuItem_CheckedChanged);
            // 
            // largeTextToolStripMenuItem
            // 
            this.largeTextToolStripMenuItem.CheckOnClick = true;
            this.largeTextToolStripMenuItem.Name = "largeTextToolStripMenuItem";
            this.largeTextToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.largeTextToolStripMenuItem.Text = "Large Text";
            this.largeTextToolStripMenuItem.CheckedChanged += new System.EventHandler(this.largeTextToolStripMenuItem_CheckedChanged);
            // 
            // showOrderPanelToolStripMenuItem
            // 
            this.showOrderPanelToolStripMenuItem.CheckOnClick = true;
            this.showOrderPanelToolStripMenuItem.Name = "showOrderPanelToolStripMenuItem";
            this.showOrderPanelToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.showOrderPanelToolStripMenuItem.Text = "Show Order Panel";
            this.showOrderPanelToolStripMenuItem.CheckedChanged += new System.EventHandler(this.showOrderPanelToolStripMenuItem_CheckedChanged);
            // 
            // volatilityEditToolStripMenuItem
            // 
            this.volatilityEditToolStripMenuItem.Name = "volatilityEditToolStripMenuItem";
            this.volatilityEditToolStripMenuItem.Size = new System.Drawing.Size(88, 20);
            this.volatilityEditToolStripMenuItem.Text = "Volatility Edit";
            this.volatilityEditToolStripMenuItem.Click += new System.EventHandler(this.volatilityEditToolStripMenuItem_Click);
            // 
            // editStrategyToolStripMenuItem
            // 
            this.editStrategyToolStripMenuItem.Enabled = false;
            this.editStrategyToolStripMenuItem.Name = "editStrategyToolStripMenuItem";
            this.editStrategyToolStripMenuItem.Size = new System.Drawing.Size(85, 20);
            this.editStrategyToolStripMenuItem.Text = "Edit Strategy";
            this.editStrategyToolStripMenuItem.Click += new System.EventHandler(this.editStrategyToolStripMenuItem_Click);
            // 
            // cloneStrategyToolStripMenuItem
            // 
            this.cloneStrategyToolStripMenuItem.Enabled = false;
            this.cloneStrategyToolStripMenuItem.Name = "cloneStrategyToolStripMenuItem";
            this.cloneStrategyToolStripMenuItem.Size = new System.Drawing.Size(96, 20);
            this.cloneStrategyToolStripMenuItem.Text = "Clone Strategy";
            this.cloneStrategyToolStripMenuItem.Click += new System.EventHandler(this.cloneStrategyToolStripMenuItem_Click);
            // 
            // cloneRangeToolStripMenuItem
            // 
            this.cloneRangeToolStripMenuItem.Enabled = false;
            this.cloneRangeToolStripMenuItem.Name = "cloneRangeToolStripMenuItem";
            this.cloneRangeToolStripMenuItem.Size = new System.Drawing.Size(86, 20);
            this.cloneRangeToolStripMenuItem.Text = "Clone Range";
            this.cloneRangeToolStripMenuItem.Click += new System.EventHandler(this.cloneRangeToolStripMenuItem_Click);
            // 
            // deleteStrategyToolStripMenuItem
            // 
            this.deleteStrategyToolStripMenuItem.Enabled = false;
            this.deleteStrategyToolStripMenuItem.Name = "deleteStrategyToolStripMenuItem";
            this.deleteStrategyToolStripMenuItem.Size = new System.Drawing.Size(98, 20);
            this.deleteStrategyToolStripMenuItem.Text = "Delete Strategy";
            this.deleteStrategyToolStripMenuItem.Click += new System.EventHandler(this.deleteStrategyToolStripMenuItem_Click);
            // 
            // viewStrategyToolStripMenuItem
            // 
            this.viewStrategyToolStripMenuItem.Enabled = false;
            this.viewStrategyToolStripMenuItem.Name = "viewStrategyToolStripMenuItem";
            this.viewStrategyToolStripMenuItem.Size = new System.Drawing.Size(90, 20);
            this.viewStrategyToolStripMenuItem.Text = "View Strategy";
            this.viewStrategyToolStripMenuItem.Click += new System.EventHandler(this.viewStrategyToolStripMenuItem_Click);
            // 
            // disableAllToolStripMenuItem
            // 
            this.disableAllToolStripMenuItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.disableAllToolStripMenuItem.BackColor = System.Drawing.Color.Red;
            this.disableAllToolStripMenuItem.Enabled = false;
            this.disableAllToolStripMenuItem.ForeColor = System.Drawing.Color.White;
            this.disableAllToolStripMenuItem.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.disableAllToolStripMenuItem.Name = "disableAllToolStripMenuItem";
            this.disableAllToolStripMenuItem.Size = new System.Drawing.Size(74, 20);
            this.disableAllToolStripMenuItem.Text = "Disable All";
            this.disableAllToolStripMenuItem.Visible = false;
            this.disableAllToolStripMenuItem.Click += new System.EventHandler(this.disableAllToolStripMenuItem_Click);
            // 
            // enableAllToolStripMenuItem
            // 
            this.enableAllToolStripMenuItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.enableAllToolStripMenuItem.BackColor = System.Drawing.Color.Green;
            this.enableAllToolStripMenuItem.ForeColor = System.Drawing.Color.White;
            this.enableAllToolStripMenuItem.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.enableAllToolStripMenuItem.Name = "enableAllToolStripMenuItem";
            this.enableAllToolStripMenuItem.Size = new System.Drawing.Size(71, 20);
            this.enableAllToolStripMenuItem.Text = "Enable All";
            this.enableAllToolStripMenuItem.Click += new System.EventHandler(this.enableAllToolStripMenuItem_Click);
            // 
            // statusDataGridViewTextBoxColumn
            // 
            this.statusDataGridViewTextBoxColumn.DataPropertyName = "Status";
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle3.NullValue = false;
            this.statusDataGridViewTextBoxColumn.DefaultCellStyle = dataGridViewCellStyle3;
            this.statusDataGridViewTextBoxColumn.HeaderText = "";
            this.statusDataGridViewTextBoxColumn.Name = "statusDataGridViewTextBoxColumn";
            this.statusDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.statusDataGridViewTextBoxColumn.ThreeState = true;
            this.statusDataGridViewTextBoxColumn.Width = 24;
            // 
            // nameDataGridViewTextBoxColumn
            // 
            this.nameDataGridViewTextBoxColumn.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn.HeaderText = "Name";
            this.nameDataGridViewTextBoxColumn.Name = "nameDataGridViewTextBoxColumn";
            this.nameDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // instrumentDescriptionDataGridViewTextBoxColumn
            // 
            this.instrumentDescriptionDataGridViewTextBoxColumn.DataPropertyName = "InstrumentDescription";
            this.instrumentDescriptionDataGridViewTextBoxColumn.HeaderText = "Description";
            this.instrumentDescriptionDataGridViewTextBoxColumn.Name = "instrumentDescriptionDataGridViewTextBoxColumn";
            this.instrumentDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.instrumentDescriptionDataGridViewTextBoxColumn.Width = 110;
            // 
            // strikeDataGridViewTextBoxColumn
            // 
            this.strikeDataGridViewTextBoxColumn.DataPropertyName = "Strike";
            this.strikeDataGridViewTextBoxColumn.HeaderText = "Strike";
            this.strikeDataGridViewTextBoxColumn.Name = "strikeDataGridViewTextBoxColumn";
            this.strikeDataGridViewTextBoxColumn.ReadOnly = true;
            this.strikeDataGridViewTextBoxColumn.Width = 82;
            // 
            // bidQtyDataGridViewTextBoxColumn
            // 
            this.bidQtyDataGridViewTextBoxColumn.DataPropertyName = "BidQuantity";
            this.bidQtyDataGridViewTextBoxColumn.HeaderText = "Bid Qty";
            this.bidQtyDataGridViewTextBoxColumn.Name = "bidQtyDataGridViewTextBoxColumn";
            this.bidQtyDataGridViewTextBoxColumn.ReadOnly = true;
            this.bidQtyDataGridViewTextBoxColumn.Width = 55;
            // 
            // bidDataGridViewTextBoxColumn
            // 
            this.bidDataGridViewTextBoxColumn.DataPropertyName = "Bid";
            this.bidDataGridViewTextBoxColumn.HeaderText = "Bid";
            this.bidDataGridViewTextBoxColumn.Name = "bidDataGridViewTextBoxColumn";
            this.bidDataGridViewTextBoxColumn.ReadOnly = true;
            this.bidDataGridViewTextBoxColumn.Width = 60;
            // 
            // askDataGridViewTextBoxColumn
            // 
            this.askDataGridViewTextBoxColumn.DataPropertyName = "Ask";
            this.askDataGridViewTextBoxColumn.HeaderText = "Ask";
            this.askDataGridViewTextBoxColumn.Name = "askDataGridViewTextBoxColumn";
            this.askDataGridViewTextBoxColumn.ReadOnly = true;
            this.askDataGridViewTextBoxColumn.Width = 60;
            // 
            // askQtyDataGridViewTextBoxColumn
            // 
            this.askQtyDataGridViewTextBoxColumn.DataPropertyName = "AskQuantity";
            this.askQtyDataGridViewTextBoxColumn.HeaderText = "Ask Qty";
            this.askQtyDataGridViewTextBoxColumn.Name = "askQtyDataGridViewTextBoxColumn";
            this.askQtyDataGridViewTextBoxColumn.ReadOnly = true;
            this.askQtyDataGridViewTextBoxColumn.Width = 55;
            // 
            // lastDataGridViewTextBoxColumn
            // 
            this.lastDataGridViewTextBoxColumn.DataPropertyName = "Last";
            this.lastDataGridViewTextBoxColumn.HeaderText = "Last";
            this.lastDataGridViewTextBoxColumn.Name = "lastDataGridViewTextBoxColumn";
            this.lastDataGridViewTextBoxColumn.ReadOnly = true;
            this.lastDataGridViewTextBoxColumn.Width = 60;
            // 
            // settleDataGridViewTextBoxColumn
            // 
            this.settleDataGridViewTextBoxColumn.DataPropertyName = "Settle";
            this.settleDataGridViewTextBoxColumn.HeaderText = "Settle";
            this.settleDataGridViewTextBoxColumn.Name = "settleDataGridViewTextBoxColumn";
            this.settleDataGridViewTextBoxColumn.ReadOnly = true;
            this.settleDataGridViewTextBoxColumn.Width = 60;
            // 
            // changeDataGridViewTextBoxColumn
            // 
            this.changeDataGridViewTextBoxColumn.DataPropertyName = "Change";
            this.changeDataGridViewTextBoxColumn.HeaderText = "Change";
            this.changeDataGridViewTextBoxColumn.Name = "changeDataGridViewTextBoxColumn";
            this.changeDataGridViewTextBoxColumn.ReadOnly = true;
            this.changeDataGridViewTextBoxColumn.Width = 60;
            // 
            // bidVolDataGridViewTextBoxColumn
            // 
            this.bidVolDataGridViewTextBoxColumn.DataPropertyName = "BidVol";
            dataGridViewCellStyle4.Format = "P3";
            this.bidVolDataGridViewTextBoxColumn.DefaultCellStyle = dataGridViewCellStyle4;
            this.bidVolDataGridViewTextBoxColumn.HeaderText = "Bid Vol";
            this.bidVolDataGridViewTextBoxColumn.Name = "bidVolDataGridViewTextBoxColumn";
            this.bidVolDataGridViewTextBoxColumn.ReadOnly = true;
            this.bidVolDataGridViewTextBoxColumn.Width = 60;
            // 
            // theoBidQuantityDataGridViewTextBoxColumn
            // 
            this.theoBidQuantityDataGridViewTextBoxColumn.DataPropertyName = "TheoBidQuantity";
            this.theoBidQuantityDataGridViewTextBoxColumn.HeaderText = "Theo Bid Qty";
            this.theoBidQuantityDataGridViewTextBoxColumn.Name = "theoBidQuantityDataGridViewTextBoxColumn";
            this.theoBidQuantityDataGridViewTextBoxColumn.ReadOnly = true;
            this.theoBidQuantityDataGridViewTextBoxColumn.Width = 80;
            // 
            // theoBidDataGridViewTextBoxColumn
            // 
            this.theoBidDataGridViewTextBoxColumn.DataPropertyName = "TheoBid";
            this.theoBidDataGridViewTextBoxColumn.HeaderText = "Theo Bid";
            this.theoBidDataGridViewTextBoxColumn.Name = "theoBidDataGridViewTextBoxColumn";
            this.theoBidDataGridViewTextBoxColumn.ReadOnly = true;
            this.theoBidDataGridViewTextBoxColumn.Width = 60;
            // 
            // theoAskDataGridViewTextBoxColumn
            // 
            this.theoAskDataGridViewTextBoxColumn.DataPropertyName = "TheoAsk";
            this.theoAskDataGridViewTextBoxColumn.HeaderText = "Theo Ask";
            this.theoAskDataGridViewTextBoxColumn.Name = "theoAskDataGridViewTextBoxColumn";
            this.theoAskDataGridViewTextBoxColumn.ReadOnly = true;
            this.theoAskDataGridViewTextBoxColumn.Width = 60;
            // 
            // theoAskQuantityDataGridViewTextBoxColumn
            // 
            this.theoAskQuantityDataGridViewTextBoxColumn.DataPropertyName = "TheoAskQuantity";
            this.theoAskQuantityDataGridViewTextBoxColumn.HeaderText = "Theo Ask Qty";
            this.theoAskQuantityDataGridViewTextBoxColumn.Name = "theoAskQuantityDataGridViewTextBoxColumn";
            this.theoAskQuantityDataGridViewTextBoxColumn.ReadOnly = true;
            this.theoAskQuantityDataGridViewTextBoxColumn.Width = 80;
            // 
            // askVolDataGridViewTextBoxColumn
            // 
            this.askVolDataGridViewTextBoxColumn.DataPropertyName = "AskVol";
            dataGridViewCellStyle5.Format = "P3";
            this.askVolDataGridViewTextBoxColumn.DefaultCellStyle = dataGridViewCellStyle5;
            this.askVolDataGridViewTextBoxColumn.HeaderText = "Ask Vol";
            this.askVolDataGridViewTextBoxColumn.Name = "askVolDataGridViewTextBoxColumn";
            this.askVolDataGridViewTextBoxColumn.ReadOnly = true;
            this.askVolDataGridViewTextBoxColumn.Width = 60;
            // 
            // reorderDataGridViewDragColumn
            // 
            dataGridViewCellStyle6.NullValue = "1";
            this.reorderDataGridViewDragColumn.DefaultCellStyle = dataGridViewCellStyle6;
            this.reorderDataGridViewDragColumn.HeaderText = "";
            this.reorderDataGridViewDragColumn.Image = global::BRINENOR.GK3.Properties.Resources.StrategyMove;
            this.reorderDataGridViewDragColumn.Name = "reorderDataGridViewDragColumn";
            this.reorderDataGridViewDragColumn.ReadOnly = true;
            this.reorderDataGridViewDragColumn.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.reorderDataGridViewDragColumn.Width = 20;
            // 
            // StrategyListForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            this.ClientSize = new System.Drawing.Size(1176, 522);
            this.Controls.Add(panel1);
            this.Controls.Add(this.mnuMain);
            this.MainMenuStrip = this.mnuMain;
            this.MinimumSize = new System.Drawing.Size(1146, 300);
            this.Name = "StrategyListForm";
            this.Padding = new System.Windows.Forms.Padding(0, 0, 0, 10);
            this.Text = "Strategy Window";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.StrategyListForm_FormClosing);
            this.Load += new System.EventHandler(this.StrategyListForm_Load);
            this.TextChanged += new System.EventHandler(this.StrategyListForm_TextChanged);
            panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.DataGridView)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.strategyListFormItemBindingSource)).EndInit();
            this.pnlOrderDude.ResumeLayout(false);
            this.mnuMain.ResumeLayout(false);
            this.mnuMain.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
