namespace BRINENOR.GK3.Forms
{
	partial class WorkspaceWindowsForm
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
			this.objectListView1 = new BrightIdeasSoftware.ObjectListView();
			this.olvcTitle = new BrightIdeasSoftware.OLVColumn();
			this.btnDeleteSelected1 = new System.Windows.Forms.Button();
			this.btnMoveSelected1 = new System.Windows.Forms.Button();
			this.btnShowSelected1 = new System.Windows.Forms.Button();
			this.btnMoveSelected2 = new System.Windows.Forms.Button();
			this.btnDeleteSelected2 = new System.Windows.Forms.Button();
			this.objectListView2 = new BrightIdeasSoftware.ObjectListView();
			this.olvColumn1 = new BrightIdeasSoftware.OLVColumn();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			System.Windows.Forms.GroupBox groupBox1 = new System.Windows.Forms.GroupBox();
			System.Windows.Forms.Panel panel1 = new System.Windows.Forms.Panel();
			System.Windows.Forms.TableLayoutPanel tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			System.Windows.Forms.Label label1 = new System.Windows.Forms.Label();
			System.Windows.Forms.Label label3 = new System.Windows.Forms.Label();
			System.Windows.Forms.Panel panel2 = new System.Windows.Forms.Panel();
			System.Windows.Forms.Label label2 = new System.Windows.Forms.Label();
			groupBox1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.objectListView1)).BeginInit();
			panel1.SuspendLayout();
			tableLayoutPanel1.SuspendLayout();
			panel2.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.objectListView2)).BeginInit();
			this.groupBox2.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox1
			// 
			groupBox1.Controls.Add(this.objectListView1);
			groupBox1.Controls.Add(panel1);
			groupBox1.Dock = System.Windows.Forms.DockStyle.Fill;
			groupBox1.ForeColor = System.Drawing.Color.White;
			groupBox1.Location = new System.Drawing.Point(3, 29);
			groupBox1.Name = "groupBox1";
			groupBox1.Size = new System.Drawing.Size(415, 156);
			groupBox1.TabIndex = 5;
			groupBox1.TabStop = false;
			groupBox1.Text = "Partially Affected";
			// 
			// objectListView1
			// 
			this.objectListView1.AllColumns.Add(this.olvcTitle);
			this.objectListView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.olvcTitle});
			this.objectListView1.Cursor = System.Windows.Forms.Cursors.Default;
			this.objectListView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.objectListView1.FullRowSelect = true;
			this.objectListView1.HideSelection = false;
			this.objectListView1.Location = new System.Drawing.Point(3, 16);
			this.objectListView1.Name = "objectListView1";
			this.objectListView1.ShowGroups = false;
			this.objectListView1.Size = new System.Drawing.Size(214, 137);
			this.objectListView1.TabIndex = 0;
			this.objectListView1.UseCompatibleStateImageBehavior = false;
			this.objectListView1.View = System.Windows.Forms.View.Details;
			this.objectListView1.SelectionChanged += new System.EventHandler(this.objectListView1_SelectionChanged);
			this.objectListView1.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.objectListView1_ItemDrag);
			this.objectListView1.MouseLeave += new System.EventHandler(this.objectListView_MouseLeave);
			this.objectListView1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.objectListView_MouseMove);
			// 
			// olvcTitle
			// 
			this.olvcTitle.AspectName = "Title";
			this.olvcTitle.FillsFreeSpace = true;
			this.olvcTitle.Text = "Title";
			this.olvcTitle.Width = 102;
			// 
			// panel1
			// 
			panel1.Controls.Add(label3);
			panel1.Controls.Add(this.btnDeleteSelected1);
			panel1.Controls.Add(this.btnMoveSelected1);
			panel1.Controls.Add(this.btnShowSelected1);
			panel1.Dock = System.Windows.Forms.DockStyle.Right;
			panel1.Location = new System.Drawing.Point(217, 16);
			panel1.Name = "panel1";
			panel1.Size = new System.Drawing.Size(195, 137);
			panel1.TabIndex = 7;
			// 
			// btnDeleteSelected1
			// 
			this.btnDeleteSelected1.Dock = System.Windows.Forms.DockStyle.Top;
			this.btnDeleteSelected1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnDeleteSelected1.Location = new System.Drawing.Point(0, 46);
			this.btnDeleteSelected1.Name = "btnDeleteSelected1";
			this.btnDeleteSelected1.Size = new System.Drawing.Size(195, 23);
			this.btnDeleteSelected1.TabIndex = 3;
			this.btnDeleteSelected1.Text = "Delete Window(s)";
			this.btnDeleteSelected1.UseVisualStyleBackColor = false;
			this.btnDeleteSelected1.Click += new System.EventHandler(this.btnDeleteSelected1_Click);
			// 
			// btnMoveSelected1
			// 
			this.btnMoveSelected1.Dock = System.Windows.Forms.DockStyle.Top;
			this.btnMoveSelected1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnMoveSelected1.Location = new System.Drawing.Point(0, 23);
			this.btnMoveSelected1.Name = "btnMoveSelected1";
			this.btnMoveSelected1.Size = new System.Drawing.Size(195, 23);
			this.btnMoveSelected1.TabIndex = 2;
			this.btnMoveSelected1.Text = "Move Window to New Location";
			this.btnMoveSelected1.UseVisualStyleBackColor = false;
			this.btnMoveSelected1.Click += new System.EventHandler(this.btnMoveSelected1_Click);
			// 
			// btnShowSelected1
			// 
			this.btnShowSelected1.Dock = System.Windows.Forms.DockStyle.Top;
			this.btnShowSelected1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnShowSelected1.Location = new System.Drawing.Point(0, 0);
			this.btnShowSelected1.Name = "btnShowSelected1";
			this.btnShowSelected1.Size = new System.Drawing.Size(195, 23);
			this.btnShowSelected1.TabIndex = 1;
			this.btnShowSelected1.Text = "Show Window(s) in Original Location";
			this.btnShowSelected1.UseVisualStyleBackColor = false;
			this.btnShowSelected1.Click += new System.EventHandler(this.btnShowSelected1_Click);
			// 
			// tableLayoutPanel1
			// 
			tableLayoutPanel1.AutoSize = true;
			tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			tableLayoutPanel1.ColumnCount = 1;
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			tableLayoutPanel1.Controls.Add(groupBox1, 0, 1);
			tableLayoutPanel1.Controls.Add(this.groupBox2, 0, 2);
			tableLayoutPanel1.Controls.Add(label1, 0, 0);
			tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			tableLayoutPanel1.Location = new System.Drawing.Point(10, 10);
			tableLayoutPanel1.Name = "tableLayoutPanel1";
			tableLayoutPanel1.RowCount = 3;
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel1.Size = new System.Drawing.Size(421, 351);
			tableLayoutPanel1.TabIndex = 7;
			// 
			// label1
			// 
			label1.AutoSize = true;
			label1.Dock = System.Windows.Forms.DockStyle.Fill;
			label1.ForeColor = System.Drawing.Color.White;
			label1.Location = new System.Drawing.Point(3, 0);
			label1.Name = "label1";
			label1.Size = new System.Drawing.Size(415, 26);
			label1.TabIndex = 7;
			label1.Text = "The following windows in your workspace have been\r\naffected by a change in screen" +
    " configuration.";
			label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// label3
			// 
			label3.Dock = System.Windows.Forms.DockStyle.Fill;
			label3.ForeColor = System.Drawing.Color.White;
			label3.Location = new System.Drawing.Point(0, 69);
			label3.Name = "label3";
			label3.Padding = new System.Windows.Forms.Padding(0, 5, 0, 0);
			label3.Size = new System.Drawing.Size(195, 68);
			label3.TabIndex = 10;
			label3.Text = "You may choose to leave these windows in their previous location or reset their po" +
    "sition manually.";
			label3.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			// 
			// panel2
			// 
			panel2.Controls.Add(label2);
			panel2.Controls.Add(this.btnDeleteSelected2);
			panel2.Controls.Add(this.btnMoveSelected2);
			panel2.Dock = System.Windows.Forms.DockStyle.Right;
			panel2.Location = new System.Drawing.Point(217, 16);
			panel2.Name = "panel2";
			panel2.Size = new System.Drawing.Size(195, 138);
			panel2.TabIndex = 5;
			// 
			// btnMoveSelected2
			// 
			this.btnMoveSelected2.Dock = System.Windows.Forms.DockStyle.Top;
			this.btnMoveSelected2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnMoveSelected2.Location = new System.Drawing.Point(0, 0);
			this.btnMoveSelected2.Name = "btnMoveSelected2";
			this.btnMoveSelected2.Size = new System.Drawing.Size(195, 23);
			this.btnMoveSelected2.TabIndex = 4;
			this.btnMoveSelected2.Text = "Move Window to New Location";
			this.btnMoveSelected2.UseVisualStyleBackColor = false;
			this.btnMoveSelected2.Click += new System.EventHandler(this.btnMoveSelected2_Click);
			// 
			// btnDeleteSelected2
			// 
			this.btnDeleteSelected2.Dock = System.Windows.Forms.DockStyle.Top;
			this.btnDeleteSelected2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnDeleteSelected2.Location = new System.Drawing.Point(0, 23);
			this.btnDeleteSelected2.Name = "btnDeleteSelected2";
			this.btnDeleteSelected2.Size = new System.Drawing.Size(195, 23);
			this.btnDeleteSelected2.TabIndex = 5;
			this.btnDeleteSelected2.Text = "Delete Window(s)";
			this.btnDeleteSelected2.UseVisualStyleBackColor = false;
			this.btnDeleteSelected2.Click += new System.EventHandler(this.btnDeleteSelected2_Click);
			// 
			// label2
			// 
			label2.Dock = System.Windows.Forms.DockStyle.Fill;
			label2.ForeColor = System.Drawing.Color.White;
			label2.Location = new System.Drawing.Point(0, 46);
			label2.Name = "label2";
			label2.Padding = new System.Windows.Forms.Padding(0, 5, 0, 0);
			label2.Size = new System.Drawing.Size(195, 92);
			label2.TabIndex = 9;
			label2.Text = "You must reset the position of these windows manually.";
			label2.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			// 
			// objectListView2
			// 
			this.objectListView2.AllColumns.Add(this.olvColumn1);
			this.objectListView2.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.olvColumn1});
			this.objectListView2.Cursor = System.Windows.Forms.Cursors.Default;
			this.objectListView2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.objectListView2.FullRowSelect = true;
			this.objectListView2.HideSelection = false;
			this.objectListView2.Location = new System.Drawing.Point(3, 16);
			this.objectListView2.Name = "objectListView2";
			this.objectListView2.ShowGroups = false;
			this.objectListView2.Size = new System.Drawing.Size(214, 138);
			this.objectListView2.TabIndex = 3;
			this.objectListView2.UseCompatibleStateImageBehavior = false;
			this.objectListView2.View = System.Windows.Forms.View.Details;
			this.objectListView2.SelectionChanged += new System.EventHandler(this.objectListView2_SelectionChanged);
			this.objectListView2.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.objectListView2_ItemDrag);
			this.objectListView2.MouseLeave += new System.EventHandler(this.objectListView_MouseLeave);
			this.objectListView2.MouseMove += new System.Windows.Forms.MouseEventHandler(this.objectListView_MouseMove);
			// 
			// olvColumn1
			// 
			this.olvColumn1.AspectName = "Title";
			this.olvColumn1.FillsFreeSpace = true;
			this.olvColumn1.Text = "Title";
			this.olvColumn1.Width = 102;
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.Add(this.objectListView2);
			this.groupBox2.Controls.Add(panel2);
			this.groupBox2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.groupBox2.ForeColor = System.Drawing.Color.White;
			this.groupBox2.Location = new System.Drawing.Point(3, 191);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Size = new System.Drawing.Size(415, 157);
			this.groupBox2.TabIndex = 6;
			this.groupBox2.TabStop = false;
			this.groupBox2.Text = "Heavily Affected";
			// 
			// WorkspaceWindowsForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
			this.ClientSize = new System.Drawing.Size(441, 371);
			this.Controls.Add(tableLayoutPanel1);
			this.ForeColor = System.Drawing.SystemColors.ControlText;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "WorkspaceWindowsForm";
			this.Padding = new System.Windows.Forms.Padding(10, 10, 10, 10);
			this.Text = "Workspace Window Recovery";
			this.Shown += new System.EventHandler(this.WorkspaceWindowsForm_Shown);
			groupBox1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.objectListView1)).EndInit();
			panel1.ResumeLayout(false);
			tableLayoutPanel1.ResumeLayout(false);
			tableLayoutPanel1.PerformLayout();
			panel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.objectListView2)).EndInit();
			this.groupBox2.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private BrightIdeasSoftware.ObjectListView objectListView1;
		private BrightIdeasSoftware.OLVColumn olvcTitle;
		private System.Windows.Forms.Button btnShowSelected1;
		private System.Windows.Forms.Button btnMoveSelected1;
		private System.Windows.Forms.Button btnDeleteSelected1;
		private System.Windows.Forms.GroupBox groupBox2;
		private BrightIdeasSoftware.ObjectListView objectListView2;
		private BrightIdeasSoftware.OLVColumn olvColumn1;
		private System.Windows.Forms.Button btnDeleteSelected2;
		private System.Windows.Forms.Button btnMoveSelected2;
	}
}
