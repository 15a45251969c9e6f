namespace BRINENOR.GK3.InstrumentExplorer
{
    partial class InstrumentFacetPicker
    {
        private global::System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.txtFilter = new global::System.Windows.Forms.TextBox();
            this.dlvItems = new global::BrightIdeasSoftware.FastDataListView();
            this.dlvcFacet = new global::BrightIdeasSoftware.OLVColumn();
            ((global::System.ComponentModel.ISupportInitialize)(this.dlvItems)).BeginInit();
            base.SuspendLayout();
            this.txtFilter.Dock = global::System.Windows.Forms.DockStyle.Top;
            this.txtFilter.ForeColor = global::System.Drawing.Color.Gray;
            this.txtFilter.Location = new global::System.Drawing.Point(0, 0);
            this.txtFilter.Name = "txtFilter";
            this.txtFilter.Size = new global::System.Drawing.Size(582, 20);
            this.txtFilter.TabIndex = 1;
            this.txtFilter.Text = "[Filter]";
            this.txtFilter.TextChanged += new global::System.EventHandler(this.txtFilter_TextChanged);
            this.txtFilter.Enter += new global::System.EventHandler(this.txtFilter_Enter);
            this.txtFilter.Leave += new global::System.EventHandler(this.txtFilter_Leave);
            global::BrightIdeasSoftware.OLVColumnCollection allColumns = this.dlvItems.AllColumns;
            global::BrightIdeasSoftware.OLVColumn[] value = new global::BrightIdeasSoftware.OLVColumn[]
            {
                this.dlvcFacet
            };
            allColumns.AddRange(value);
            global::BrightIdeasSoftware.OLVColumnCollection columns = this.dlvItems.Columns;
            global::System.Windows.Forms.ColumnHeader[] value2 = new global::System.Windows.Forms.ColumnHeader[]
            {
                this.dlvcFacet
            };
            columns.AddRange(value2);
            this.dlvItems.DataSource = null;
            this.dlvItems.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.dlvItems.EmptyListMsg = "";
            this.dlvItems.FullRowSelect = true;
            this.dlvItems.HeaderStyle = global::System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.dlvItems.HideSelection = false;
            this.dlvItems.Location = new global::System.Drawing.Point(0, 20);
            this.dlvItems.MultiSelect = false;
            this.dlvItems.Name = "dlvItems";
            this.dlvItems.SelectColumnsOnRightClickBehaviour = global::BrightIdeasSoftware.ObjectListView.ColumnSelectBehaviour.ModalDialog;
            this.dlvItems.ShowFilterMenuOnRightClick = false;
            this.dlvItems.ShowGroups = false;
            this.dlvItems.ShowImagesOnSubItems = true;
            this.dlvItems.Size = new global::System.Drawing.Size(582, 263);
            this.dlvItems.TabIndex = 0;
            this.dlvItems.UseCompatibleStateImageBehavior = false;
            this.dlvItems.UseFiltering = true;
            this.dlvItems.View = global::System.Windows.Forms.View.Details;
            this.dlvItems.VirtualMode = true;
            this.dlvItems.SelectionChanged += new global::System.EventHandler(this.dlvItems_SelectionChanged);
            this.dlvItems.MouseDoubleClick += new global::System.Windows.Forms.MouseEventHandler(this.dlvItems_MouseDoubleClick);
            this.dlvcFacet.AspectName = "Text";
            this.dlvcFacet.FillsFreeSpace = true;
            this.dlvcFacet.Groupable = false;
            this.dlvcFacet.Text = "";
            this.dlvcFacet.Width = 200;
            base.AutoScaleDimensions = new global::System.Drawing.SizeF(6f, 13f);
            base.AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.Font;
            base.Controls.Add(this.dlvItems);
            base.Controls.Add(this.txtFilter);
            base.Name = "InstrumentFacetPicker";
            base.Size = new global::System.Drawing.Size(582, 283);
            ((global::System.ComponentModel.ISupportInitialize)(this.dlvItems)).EndInit();
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        private global::System.Windows.Forms.TextBox txtFilter;

        private global::BrightIdeasSoftware.FastDataListView dlvItems;

        private global::BrightIdeasSoftware.OLVColumn dlvcFacet;

        #endregion
    }
}
