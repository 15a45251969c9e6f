namespace BRINENOR.GK3.Forms {
	partial class FormulaEntryForm {
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing) {
			if(disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region --- Windows Form Designer generated code ---

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
            this.lblMessage = new System.Windows.Forms.Label();
            this.txtFormulaBox = new BRINENOR.GK3.Controls.FormulaBox();
            this.cmbSavedFormulas = new System.Windows.Forms.ComboBox();
            System.Windows.Forms.TableLayoutPanel groupToolss = new System.Windows.Forms.TableLayoutPanel();
            System.Windows.Forms.Button btnCancel = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnOk = new System.Windows.Forms.Button();
            groupToolss.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            groupToolss.ColumnCount = 3;
            groupToolss.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            groupToolss.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            groupToolss.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            groupToolss.Controls.Add(this.lblMessage, 0, 0);
            groupToolss.Controls.Add(btnCancel, 2, 2);
            groupToolss.Controls.Add(btnOk, 1, 2);
            groupToolss.Controls.Add(this.txtFormulaBox, 0, 1);
            groupToolss.Controls.Add(this.cmbSavedFormulas, 0, 2);
            groupToolss.Dock = System.Windows.Forms.DockStyle.Fill;
            groupToolss.Location = new System.Drawing.Point(0, 0);
            groupToolss.Name = "tableLayoutPanel1";
            groupToolss.RowCount = 3;
            groupToolss.RowStyles.Add(new System.Windows.Forms.RowStyle());
            groupToolss.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            groupToolss.RowStyles.Add(new System.Windows.Forms.RowStyle());
            groupToolss.Size = new System.Drawing.Size(522, 100);
            groupToolss.TabIndex = 9;
            // 
            // lblMessage
            // 
            this.lblMessage.AutoSize = true;
            groupToolss.SetColumnSpan(this.lblMessage, 3);
            this.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblMessage.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblMessage.Location = new System.Drawing.Point(3, 0);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new System.Drawing.Size(516, 15);
            this.lblMessage.TabIndex = 2;
            this.lblMessage.Text = "Enter Filtering Formula";
            this.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // btnCancel
            // 
            btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            btnCancel.Dock = System.Windows.Forms.DockStyle.Fill;
            btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            btnCancel.Location = new System.Drawing.Point(444, 74);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 23);
            btnCancel.TabIndex = 1;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOk
            // 
            btnOk.Dock = System.Windows.Forms.DockStyle.Fill;
            btnOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
            btnOk.Location = new System.Drawing.Point(363, 74);
            btnOk.Name = "btnOk";
            btnOk.Size = new System.Drawing.Size(75, 23);
            btnOk.TabIndex = 0;
            btnOk.Text = "OK";
            btnOk.UseVisualStyleBackColor = true;
            btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // txtFormulaBox
            // 
            this.txtFormulaBox.AcceptsTab = true;
            groupToolss.SetColumnSpan(this.txtFormulaBox, 3);
            this.txtFormulaBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtFormulaBox.Location = new System.Drawing.Point(3, 18);
            this.txtFormulaBox.Name = "txtFormulaBox";
            this.txtFormulaBox.Size = new System.Drawing.Size(516, 50);
            this.txtFormulaBox.TabIndex = 5;
            this.txtFormulaBox.Text = "";
            this.txtFormulaBox.TextChanged += new System.EventHandler(this.txtFormulaBox_TextChanged);
            // 
            // cmbSavedFormulas
            // 
            this.cmbSavedFormulas.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cmbSavedFormulas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSavedFormulas.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmbSavedFormulas.FormattingEnabled = true;
            this.cmbSavedFormulas.Location = new System.Drawing.Point(3, 74);
            this.cmbSavedFormulas.Name = "cmbSavedFormulas";
            this.cmbSavedFormulas.Size = new System.Drawing.Size(354, 21);
            this.cmbSavedFormulas.TabIndex = 3;
            this.cmbSavedFormulas.SelectionChangeCommitted += new System.EventHandler(this.cmbSavedFormulas_SelectionChangeCommitted);
            // 
            // FormulaEntryForm
            // 
            this.AcceptButton = btnOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = btnCancel;
            this.ClientSize = new System.Drawing.Size(522, 100);
            this.Controls.Add(groupToolss);
            this.MinimumSize = new System.Drawing.Size(300, 138);
            this.Name = "FormulaEntryForm";
            this.Text = "Filter Formula Entry";
            this.Load += new System.EventHandler(this.FormulaEntryForm_Load);
            groupToolss.ResumeLayout(false);
            groupToolss.PerformLayout();
            this.ResumeLayout(false);

		}
		#endregion

		private System.ComponentModel.IContainer components = null;
		private InstrumentListForm _owner;
		private string _selectedFormulaName;

		private System.Windows.Forms.Label lblMessage;
		private BRINENOR.GK3.Controls.FormulaBox txtFormulaBox;
		private System.Windows.Forms.ComboBox cmbSavedFormulas;
	}
}
