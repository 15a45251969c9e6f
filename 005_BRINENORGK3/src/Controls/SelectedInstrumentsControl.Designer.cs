namespace BRINENOR.GK3.Controls
{
    partial class SelectedInstrumentsControl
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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.dgvInstruments = new BRINENOR.GK3.Controls.DataGridViewThrottledPaint();
            this.nameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.instrumentDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.instrumentPairBindingSource = new System.Windows.Forms.BindingSource(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.dgvInstruments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.instrumentPairBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // dgvInstruments
            // 
            this.dgvInstruments.AllowUserToResizeRows = false;
            this.dgvInstruments.AutoGenerateColumns = false;
            this.dgvInstruments.BackgroundColor = System.Drawing.Color.Gainsboro;
            this.dgvInstruments.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvInstruments.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.nameDataGridViewTextBoxColumn,
            this.instrumentDataGridViewTextBoxColumn});
            this.dgvInstruments.DataSource = this.instrumentPairBindingSource;
            this.dgvInstruments.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgvInstruments.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(240)))), ((int)(((byte)(240)))));
            this.dgvInstruments.Location = new System.Drawing.Point(0, 0);
            this.dgvInstruments.Name = "dgvInstruments";
            this.dgvInstruments.RowHeadersVisible = false;
            this.dgvInstruments.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvInstruments.Size = new System.Drawing.Size(554, 163);
            this.dgvInstruments.TabIndex = 1;
            this.dgvInstruments.SelectionChanged += new System.EventHandler(this.dgvInstruments_SelectionChanged);
            // 
            // nameDataGridViewTextBoxColumn
            // 
            this.nameDataGridViewTextBoxColumn.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn.HeaderText = "Name";
            this.nameDataGridViewTextBoxColumn.Name = "nameDataGridViewTextBoxColumn";
            this.nameDataGridViewTextBoxColumn.ReadOnly = true;
            this.nameDataGridViewTextBoxColumn.Width = 70;
            // 
            // instrumentDataGridViewTextBoxColumn
            // 
            this.instrumentDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.instrumentDataGridViewTextBoxColumn.DataPropertyName = "InstrumentName";
            this.instrumentDataGridViewTextBoxColumn.HeaderText = "Instrument";
            this.instrumentDataGridViewTextBoxColumn.Name = "instrumentDataGridViewTextBoxColumn";
            this.instrumentDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // instrumentPairBindingSource
            // 
            this.instrumentPairBindingSource.DataSource = typeof(BRINENOR.GK3.Controls.InstrumentPair);
            // 
            // SelectedInstrumentsControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.dgvInstruments);
            this.Name = "SelectedInstrumentsControl";
            this.Size = new System.Drawing.Size(554, 163);
            ((System.ComponentModel.ISupportInitialize)(this.dgvInstruments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.instrumentPairBindingSource)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private DataGridViewThrottledPaint dgvInstruments;
        private System.Windows.Forms.BindingSource instrumentPairBindingSource;
        private System.Windows.Forms.DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn instrumentDataGridViewTextBoxColumn;
    }
}
