namespace BRINENOR.GK3.InstrumentExplorer
{
    partial class InstrumentExplorerForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private BRINENOR.GK3.InstrumentExplorer.InstrumentExplorerControl instrumentExplorer;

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

        #region  Windows Form Designer generated code 

        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.instrumentExplorer = new BRINENOR.GK3.InstrumentExplorer.InstrumentExplorerControl();
            this.cmbAdapter = new System.Windows.Forms.ComboBox();
            this.btnAdd = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.olvSelected = new BrightIdeasSoftware.FastDataListView();
            this.btnRemove = new System.Windows.Forms.Button();
            this.btnSubscribe = new System.Windows.Forms.Button();
            System.Windows.Forms.SplitContainer splitContainer1;
            BrightIdeasSoftware.OLVColumn olvcSource;
            BrightIdeasSoftware.OLVColumn olvcInstrument;
            System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
            System.Windows.Forms.FlowLayoutPanel flowLayoutPanel2;
            System.Windows.Forms.Label label1;
            splitContainer1 = new System.Windows.Forms.SplitContainer();
            olvcSource = new BrightIdeasSoftware.OLVColumn();
            olvcInstrument = new BrightIdeasSoftware.OLVColumn();
            flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            flowLayoutPanel2 = new System.Windows.Forms.FlowLayoutPanel();
            label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(splitContainer1)).BeginInit();
            splitContainer1.Panel1.SuspendLayout();
            splitContainer1.Panel2.SuspendLayout();
            splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.olvSelected)).BeginInit();
            flowLayoutPanel1.SuspendLayout();
            flowLayoutPanel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            splitContainer1.BackColor = System.Drawing.Color.White;
            splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            splitContainer1.Location = new System.Drawing.Point(10, 37);
            splitContainer1.Name = "splitContainer1";
            splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer1.Panel1
            // 
            splitContainer1.Panel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            splitContainer1.Panel1.Controls.Add(this.instrumentExplorer);
            splitContainer1.Panel1.Controls.Add(this.panel1);
            splitContainer1.Panel1.Controls.Add(this.btnAdd);
            splitContainer1.Panel1.Controls.Add(this.btnRemove);
            splitContainer1.Panel1.Padding = new System.Windows.Forms.Padding(0, 7, 0, 3);
            // 
            // splitContainer1.Panel2
            // 
            splitContainer1.Panel2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            splitContainer1.Panel2.Controls.Add(this.olvSelected);
            splitContainer1.Panel2.Padding = new System.Windows.Forms.Padding(0, 3, 0, 10);
            splitContainer1.Size = new System.Drawing.Size(564, 487);
            splitContainer1.SplitterDistance = 276;
            splitContainer1.TabIndex = 3;
            // 
            // instrumentExplorer
            // 
            this.instrumentExplorer.AutoScroll = true;
            this.instrumentExplorer.BackColor = System.Drawing.SystemColors.Control;
            this.instrumentExplorer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.instrumentExplorer.ForeColor = System.Drawing.Color.Black;
            this.instrumentExplorer.Location = new System.Drawing.Point(0, 7);
            this.instrumentExplorer.Name = "instrumentExplorer";
            this.instrumentExplorer.Size = new System.Drawing.Size(564, 210);
            this.instrumentExplorer.TabIndex = 0;
            this.instrumentExplorer.SelectedIdentifiersChanged += new System.EventHandler(this.instrumentExplorer_SelectedIdentifiersChanged);
            // 
            // panel1
            // 
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 217);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(564, 10);
            this.panel1.TabIndex = 2;
            // 
            // btnAdd
            // 
            this.btnAdd.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.btnAdd.Enabled = false;
            this.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnAdd.Font = new System.Drawing.Font("Arial", 8.25F);
            this.btnAdd.ForeColor = System.Drawing.Color.Black;
            this.btnAdd.Location = new System.Drawing.Point(0, 227);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(564, 23);
            this.btnAdd.TabIndex = 1;
            this.btnAdd.Text = "▼ Add ▼";
            this.btnAdd.UseVisualStyleBackColor = true;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // olvSelected
            // 
            this.olvSelected.AllColumns.Add(olvcSource);
            this.olvSelected.AllColumns.Add(olvcInstrument);
            this.olvSelected.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            olvcSource,
            olvcInstrument});
            this.olvSelected.Cursor = System.Windows.Forms.Cursors.Default;
            this.olvSelected.DataSource = null;
            this.olvSelected.Dock = System.Windows.Forms.DockStyle.Fill;
            this.olvSelected.FullRowSelect = true;
            this.olvSelected.GridLines = true;
            this.olvSelected.HideSelection = false;
            this.olvSelected.Location = new System.Drawing.Point(0, 3);
            this.olvSelected.Name = "olvSelected";
            this.olvSelected.ShowGroups = false;
            this.olvSelected.Size = new System.Drawing.Size(564, 194);
            this.olvSelected.TabIndex = 0;
            this.olvSelected.UseCompatibleStateImageBehavior = false;
            this.olvSelected.View = System.Windows.Forms.View.Details;
            this.olvSelected.VirtualMode = true;
            this.olvSelected.SelectionChanged += new System.EventHandler(this.olvSelected_SelectionChanged);
            // 
            // olvcSource
            // 
            olvcSource.AspectName = "Source";
            olvcSource.Text = "Source";
            // 
            // olvcInstrument
            // 
            olvcInstrument.AspectName = "Details";
            olvcInstrument.FillsFreeSpace = true;
            olvcInstrument.Text = "Instrument";
            olvcInstrument.Width = 200;
            // 
            // btnRemove
            // 
            this.btnRemove.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.btnRemove.Enabled = false;
            this.btnRemove.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnRemove.Font = new System.Drawing.Font("Arial", 8.25F);
            this.btnRemove.ForeColor = System.Drawing.Color.Black;
            this.btnRemove.Location = new System.Drawing.Point(0, 250);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(564, 23);
            this.btnRemove.TabIndex = 3;
            this.btnRemove.Text = "▲ Remove ▲";
            this.btnRemove.UseVisualStyleBackColor = true;
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // flowLayoutPanel1
            // 
            flowLayoutPanel1.AutoSize = true;
            flowLayoutPanel1.Controls.Add(this.btnSubscribe);
            flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            flowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            flowLayoutPanel1.Location = new System.Drawing.Point(10, 524);
            flowLayoutPanel1.Name = "flowLayoutPanel1";
            flowLayoutPanel1.Size = new System.Drawing.Size(564, 28);
            flowLayoutPanel1.TabIndex = 1;
            // 
            // btnSubscribe
            // 
            this.btnSubscribe.AutoSize = true;
            this.btnSubscribe.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.btnSubscribe.Enabled = false;
            this.btnSubscribe.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnSubscribe.ForeColor = System.Drawing.Color.Black;
            this.btnSubscribe.Location = new System.Drawing.Point(455, 3);
            this.btnSubscribe.Name = "btnSubscribe";
            this.btnSubscribe.Size = new System.Drawing.Size(106, 22);
            this.btnSubscribe.TabIndex = 0;
            this.btnSubscribe.Text = "Subscribe && Close";
            this.btnSubscribe.UseVisualStyleBackColor = true;
            this.btnSubscribe.Click += new System.EventHandler(this.btnSubscribe_Click);
            // 
            // flowLayoutPanel2
            // 
            flowLayoutPanel2.AutoSize = true;
            flowLayoutPanel2.Controls.Add(label1);
            flowLayoutPanel2.Controls.Add(this.cmbAdapter);
            flowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Top;
            flowLayoutPanel2.Location = new System.Drawing.Point(10, 10);
            flowLayoutPanel2.Name = "flowLayoutPanel2";
            flowLayoutPanel2.Size = new System.Drawing.Size(564, 27);
            flowLayoutPanel2.TabIndex = 2;
            // 
            // label1
            // 
            label1.Anchor = System.Windows.Forms.AnchorStyles.Left;
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(3, 7);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(47, 13);
            label1.TabIndex = 1;
            label1.Text = "Adapter:";
            // 
            // cmbAdapter
            // 
            this.cmbAdapter.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.cmbAdapter.DisplayMember = "Runtime";
            this.cmbAdapter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbAdapter.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmbAdapter.Location = new System.Drawing.Point(56, 3);
            this.cmbAdapter.Name = "cmbAdapter";
            this.cmbAdapter.Size = new System.Drawing.Size(162, 21);
            this.cmbAdapter.TabIndex = 0;
            this.cmbAdapter.ValueMember = "Runtime";
            this.cmbAdapter.SelectedIndexChanged += new System.EventHandler(this.cmbAdapter_SelectedIndexChanged);
            // 
            // InstrumentExplorerForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            this.ClientSize = new System.Drawing.Size(584, 562);
            this.Controls.Add(splitContainer1);
            this.Controls.Add(flowLayoutPanel1);
            this.Controls.Add(flowLayoutPanel2);
            this.ForeColor = System.Drawing.Color.White;
            this.Name = "InstrumentExplorerForm";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Text = "Instrument Explorer";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.InstrumentExplorerForm_FormClosed);
            splitContainer1.Panel1.ResumeLayout(false);
            splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(splitContainer1)).EndInit();
            splitContainer1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.olvSelected)).EndInit();
            flowLayoutPanel1.ResumeLayout(false);
            flowLayoutPanel1.PerformLayout();
            flowLayoutPanel2.ResumeLayout(false);
            flowLayoutPanel2.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ComboBox cmbAdapter;
        private System.Windows.Forms.Button btnAdd;
        private BrightIdeasSoftware.FastDataListView olvSelected;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btnSubscribe;
        private System.Windows.Forms.Button btnRemove;
    }
}
