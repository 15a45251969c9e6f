namespace BRINENOR.GK3.Controls
{
	partial class FormulaEntry
	{
		private System.ComponentModel.IContainer components = null;

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.lblCalculateResult = new System.Windows.Forms.Label();
			this.lblMessage = new System.Windows.Forms.Label();
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnCalculate = new System.Windows.Forms.Button();
			this.btnOk = new System.Windows.Forms.Button();
			this.txtFormulaBox = new BRINENOR.GK3.Controls.FormulaBox();
			this.cmbSavedFormulas = new System.Windows.Forms.ComboBox();
			System.Windows.Forms.TableLayoutPanel tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			System.Windows.Forms.Label label1 = new System.Windows.Forms.Label();
			tableLayoutPanel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// tableLayoutPanel1
			// 
			tableLayoutPanel1.ColumnCount = 4;
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			tableLayoutPanel1.Controls.Add(this.lblCalculateResult, 2, 0);
			tableLayoutPanel1.Controls.Add(this.lblMessage, 0, 0);
			tableLayoutPanel1.Controls.Add(this.btnCancel, 3, 2);
			tableLayoutPanel1.Controls.Add(this.btnCalculate, 1, 2);
			tableLayoutPanel1.Controls.Add(this.btnOk, 2, 2);
			tableLayoutPanel1.Controls.Add(this.txtFormulaBox, 0, 1);
			tableLayoutPanel1.Controls.Add(this.cmbSavedFormulas, 0, 2);
			tableLayoutPanel1.Controls.Add(label1, 1, 0);
			tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			tableLayoutPanel1.Location = new System.Drawing.Point(10, 6);
			tableLayoutPanel1.Name = "tableLayoutPanel1";
			tableLayoutPanel1.RowCount = 3;
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
			tableLayoutPanel1.Size = new System.Drawing.Size(518, 99);
			tableLayoutPanel1.TabIndex = 8;
			// 
			// lblCalculateResult
			// 
			this.lblCalculateResult.AutoEllipsis = true;
			this.lblCalculateResult.AutoSize = true;
			tableLayoutPanel1.SetColumnSpan(this.lblCalculateResult, 2);
			this.lblCalculateResult.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblCalculateResult.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F);
			this.lblCalculateResult.Location = new System.Drawing.Point(357, 0);
			this.lblCalculateResult.Name = "lblCalculateResult";
			this.lblCalculateResult.Size = new System.Drawing.Size(158, 15);
			this.lblCalculateResult.TabIndex = 7;
			this.lblCalculateResult.Text = "{Result}";
			this.lblCalculateResult.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblMessage
			// 
			this.lblMessage.AutoSize = true;
			this.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblMessage.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblMessage.Location = new System.Drawing.Point(3, 0);
			this.lblMessage.Name = "lblMessage";
			this.lblMessage.Size = new System.Drawing.Size(267, 15);
			this.lblMessage.TabIndex = 2;
			this.lblMessage.Text = "Enter Price Formula";
			this.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// btnCancel
			// 
			this.btnCancel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnCancel.Location = new System.Drawing.Point(438, 73);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(77, 23);
			this.btnCancel.TabIndex = 1;
			this.btnCancel.Text = "Cancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// btnCalculate
			// 
			this.btnCalculate.Dock = System.Windows.Forms.DockStyle.Fill;
			this.btnCalculate.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnCalculate.Location = new System.Drawing.Point(276, 73);
			this.btnCalculate.Name = "btnCalculate";
			this.btnCalculate.Size = new System.Drawing.Size(75, 23);
			this.btnCalculate.TabIndex = 4;
			this.btnCalculate.Text = "Calculate";
			this.btnCalculate.UseVisualStyleBackColor = true;
			this.btnCalculate.Click += new System.EventHandler(this.btnCalculate_Click);
			// 
			// btnOk
			// 
			this.btnOk.Dock = System.Windows.Forms.DockStyle.Fill;
			this.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnOk.Location = new System.Drawing.Point(357, 73);
			this.btnOk.Name = "btnOk";
			this.btnOk.Size = new System.Drawing.Size(75, 23);
			this.btnOk.TabIndex = 0;
			this.btnOk.Text = "OK";
			this.btnOk.UseVisualStyleBackColor = true;
			this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
			// 
			// txtFormulaBox
			// 
			this.txtFormulaBox.AcceptsTab = true;
			tableLayoutPanel1.SetColumnSpan(this.txtFormulaBox, 4);
			this.txtFormulaBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.txtFormulaBox.Location = new System.Drawing.Point(3, 18);
			this.txtFormulaBox.Name = "txtFormulaBox";
			this.txtFormulaBox.Size = new System.Drawing.Size(512, 49);
			this.txtFormulaBox.TabIndex = 5;
			this.txtFormulaBox.Text = "";
			// 
			// cmbSavedFormulas
			// 
			this.cmbSavedFormulas.Dock = System.Windows.Forms.DockStyle.Fill;
			this.cmbSavedFormulas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbSavedFormulas.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmbSavedFormulas.FormattingEnabled = true;
			this.cmbSavedFormulas.Items.AddRange(new object[] {
            "Saved Formula 1",
            "Saved Formula 2",
            "Saved Formula 3",
            "Saved Formula 4",
            "Unsaved Formula 1"});
			this.cmbSavedFormulas.Location = new System.Drawing.Point(3, 73);
			this.cmbSavedFormulas.Name = "cmbSavedFormulas";
			this.cmbSavedFormulas.Size = new System.Drawing.Size(267, 21);
			this.cmbSavedFormulas.TabIndex = 3;
			this.cmbSavedFormulas.SelectionChangeCommitted += new System.EventHandler(this.cmbSavedFormulas_SelectionChangeCommitted);
			// 
			// label1
			// 
			label1.AutoSize = true;
			label1.Dock = System.Windows.Forms.DockStyle.Fill;
			label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			label1.Location = new System.Drawing.Point(276, 0);
			label1.Name = "label1";
			label1.Size = new System.Drawing.Size(75, 15);
			label1.TabIndex = 6;
			label1.Text = "Result: ";
			label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// FormulaEntry
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange;
			this.BackColor = System.Drawing.Color.DarkGray;
			this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.Controls.Add(tableLayoutPanel1);
			this.Name = "FormulaEntry";
			this.Padding = new System.Windows.Forms.Padding(10, 6, 10, 6);
			this.Size = new System.Drawing.Size(538, 111);
			tableLayoutPanel1.ResumeLayout(false);
			tableLayoutPanel1.PerformLayout();
			this.ResumeLayout(false);
		}

		#endregion

		private System.Windows.Forms.Button btnOk;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Label lblMessage;
		private System.Windows.Forms.ComboBox cmbSavedFormulas;
		private System.Windows.Forms.Button btnCalculate;
		private FormulaBox txtFormulaBox;
		private System.Windows.Forms.Label lblCalculateResult;
	}
}
