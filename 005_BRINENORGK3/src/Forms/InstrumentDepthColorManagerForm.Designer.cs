using System.Drawing;
using System.Windows.Forms;

namespace BRINENOR.GK3.Forms {
	partial class InstrumentDepthColorManagerForm {
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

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

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.btnEdit = new System.Windows.Forms.Button();
			this.pnlSell = new System.Windows.Forms.Panel();
			this.pnlAsk3 = new System.Windows.Forms.Panel();
			this.lblAskFore = new System.Windows.Forms.Label();
			this.pnlAsk1 = new System.Windows.Forms.Panel();
			this.pnlAsk2 = new System.Windows.Forms.Panel();
			this.pnlPrice = new System.Windows.Forms.Panel();
			this.lblPrice = new System.Windows.Forms.Label();
			this.pnlBuy = new System.Windows.Forms.Panel();
			this.pnlBid3 = new System.Windows.Forms.Panel();
			this.pnlBid1 = new System.Windows.Forms.Panel();
			this.lblBidFore = new System.Windows.Forms.Label();
			this.pnlBid2 = new System.Windows.Forms.Panel();
			this.panel1 = new System.Windows.Forms.Panel();
			this.panel2 = new System.Windows.Forms.Panel();
			this.btnSaveToAll = new System.Windows.Forms.Button();
			this.btnSave = new System.Windows.Forms.Button();
			this.pnlSell.SuspendLayout();
			this.pnlAsk3.SuspendLayout();
			this.pnlPrice.SuspendLayout();
			this.pnlBuy.SuspendLayout();
			this.pnlBid1.SuspendLayout();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnEdit
			// 
			this.btnEdit.Enabled = false;
			this.btnEdit.Location = new System.Drawing.Point(12, 12);
			this.btnEdit.Name = "btnEdit";
			this.btnEdit.Size = new System.Drawing.Size(212, 44);
			this.btnEdit.TabIndex = 0;
			this.btnEdit.Text = "Edit Color";
			this.btnEdit.UseVisualStyleBackColor = true;
			this.btnEdit.Click += new System.EventHandler(this.btnEdit_Click);
			// 
			// pnlSell
			// 
			this.pnlSell.Controls.Add(this.pnlAsk3);
			this.pnlSell.Controls.Add(this.pnlAsk1);
			this.pnlSell.Controls.Add(this.pnlAsk2);
			this.pnlSell.Dock = System.Windows.Forms.DockStyle.Left;
			this.pnlSell.Location = new System.Drawing.Point(160, 71);
			this.pnlSell.Name = "pnlSell";
			this.pnlSell.Size = new System.Drawing.Size(75, 398);
			this.pnlSell.TabIndex = 31;
			this.pnlSell.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlSell_MouseClick);
			// 
			// pnlAsk3
			// 
			this.pnlAsk3.Controls.Add(this.lblAskFore);
			this.pnlAsk3.Location = new System.Drawing.Point(3, 159);
			this.pnlAsk3.Name = "pnlAsk3";
			this.pnlAsk3.Size = new System.Drawing.Size(72, 26);
			this.pnlAsk3.TabIndex = 3;
			this.pnlAsk3.BackColorChanged += new System.EventHandler(this.pnlAsk3_BackColorChanged);
			// 
			// lblAskFore
			// 
			this.lblAskFore.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblAskFore.Location = new System.Drawing.Point(0, 0);
			this.lblAskFore.Name = "lblAskFore";
			this.lblAskFore.Size = new System.Drawing.Size(72, 26);
			this.lblAskFore.TabIndex = 1;
			this.lblAskFore.Text = "Quantity";
			this.lblAskFore.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.lblAskFore.MouseClick += new System.Windows.Forms.MouseEventHandler(this.lblBidFore_MouseClick);
			// 
			// pnlAsk1
			// 
			this.pnlAsk1.Location = new System.Drawing.Point(3, 95);
			this.pnlAsk1.Name = "pnlAsk1";
			this.pnlAsk1.Size = new System.Drawing.Size(72, 26);
			this.pnlAsk1.TabIndex = 4;
			this.pnlAsk1.BackColorChanged += new System.EventHandler(this.pnlAsk1_BackColorChanged);
			this.pnlAsk1.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlAsk1_MouseClick);
			// 
			// pnlAsk2
			// 
			this.pnlAsk2.Location = new System.Drawing.Point(3, 127);
			this.pnlAsk2.Name = "pnlAsk2";
			this.pnlAsk2.Size = new System.Drawing.Size(72, 26);
			this.pnlAsk2.TabIndex = 2;
			this.pnlAsk2.BackColorChanged += new System.EventHandler(this.pnlAsk2_BackColorChanged);
			this.pnlAsk2.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlAsk2_MouseClick);
			// 
			// pnlPrice
			// 
			this.pnlPrice.Controls.Add(this.lblPrice);
			this.pnlPrice.Dock = System.Windows.Forms.DockStyle.Left;
			this.pnlPrice.Location = new System.Drawing.Point(75, 71);
			this.pnlPrice.Name = "pnlPrice";
			this.pnlPrice.Size = new System.Drawing.Size(85, 398);
			this.pnlPrice.TabIndex = 32;
			this.pnlPrice.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlPrice_MouseClick);
			// 
			// lblPrice
			// 
			this.lblPrice.AutoSize = true;
			this.lblPrice.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblPrice.Location = new System.Drawing.Point(22, 196);
			this.lblPrice.Name = "lblPrice";
			this.lblPrice.Size = new System.Drawing.Size(39, 16);
			this.lblPrice.TabIndex = 0;
			this.lblPrice.Text = "Price";
			this.lblPrice.MouseClick += new System.Windows.Forms.MouseEventHandler(this.lblPrice_MouseClick);
			// 
			// pnlBuy
			// 
			this.pnlBuy.Controls.Add(this.pnlBid3);
			this.pnlBuy.Controls.Add(this.pnlBid1);
			this.pnlBuy.Controls.Add(this.pnlBid2);
			this.pnlBuy.Dock = System.Windows.Forms.DockStyle.Left;
			this.pnlBuy.Location = new System.Drawing.Point(0, 71);
			this.pnlBuy.Name = "pnlBuy";
			this.pnlBuy.Size = new System.Drawing.Size(75, 398);
			this.pnlBuy.TabIndex = 30;
			this.pnlBuy.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlBuy_MouseClick);
			// 
			// pnlBid3
			// 
			this.pnlBid3.Location = new System.Drawing.Point(0, 285);
			this.pnlBid3.Name = "pnlBid3";
			this.pnlBid3.Size = new System.Drawing.Size(72, 26);
			this.pnlBid3.TabIndex = 1;
			this.pnlBid3.BackColorChanged += new System.EventHandler(this.pnlBid3_BackColorChanged);
			this.pnlBid3.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlBid3_MouseClick);
			// 
			// pnlBid1
			// 
			this.pnlBid1.Controls.Add(this.lblBidFore);
			this.pnlBid1.Location = new System.Drawing.Point(0, 221);
			this.pnlBid1.Name = "pnlBid1";
			this.pnlBid1.Size = new System.Drawing.Size(72, 26);
			this.pnlBid1.TabIndex = 1;
			this.pnlBid1.BackColorChanged += new System.EventHandler(this.pnlBid1_BackColorChanged);
			// 
			// lblBidFore
			// 
			this.lblBidFore.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblBidFore.Location = new System.Drawing.Point(0, 0);
			this.lblBidFore.Name = "lblBidFore";
			this.lblBidFore.Size = new System.Drawing.Size(72, 26);
			this.lblBidFore.TabIndex = 0;
			this.lblBidFore.Text = "Quantity";
			this.lblBidFore.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.lblBidFore.MouseClick += new System.Windows.Forms.MouseEventHandler(this.lblAskFore_MouseClick);
			// 
			// pnlBid2
			// 
			this.pnlBid2.Location = new System.Drawing.Point(0, 253);
			this.pnlBid2.Name = "pnlBid2";
			this.pnlBid2.Size = new System.Drawing.Size(72, 26);
			this.pnlBid2.TabIndex = 0;
			this.pnlBid2.BackColorChanged += new System.EventHandler(this.pnlBid2_BackColorChanged);
			this.pnlBid2.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pnlBid2_MouseClick);
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
			this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.panel1.Controls.Add(this.btnEdit);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(236, 71);
			this.panel1.TabIndex = 33;
			// 
			// panel2
			// 
			this.panel2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.panel2.Controls.Add(this.btnSaveToAll);
			this.panel2.Controls.Add(this.btnSave);
			this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel2.Location = new System.Drawing.Point(0, 469);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(236, 72);
			this.panel2.TabIndex = 34;
			// 
			// btnSaveToAll
			// 
			this.btnSaveToAll.Location = new System.Drawing.Point(12, 43);
			this.btnSaveToAll.Name = "btnSaveToAll";
			this.btnSaveToAll.Size = new System.Drawing.Size(212, 22);
			this.btnSaveToAll.TabIndex = 2;
			this.btnSaveToAll.Text = "Apply Changes to all MD Windows";
			this.btnSaveToAll.UseVisualStyleBackColor = true;
			this.btnSaveToAll.Click += new System.EventHandler(this.btnSaveToAll_Click);
			// 
			// btnSave
			// 
			this.btnSave.Location = new System.Drawing.Point(12, 15);
			this.btnSave.Name = "btnSave";
			this.btnSave.Size = new System.Drawing.Size(212, 22);
			this.btnSave.TabIndex = 1;
			this.btnSave.Text = "Save Changes";
			this.btnSave.UseVisualStyleBackColor = true;
			this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
			// 
			// InstrumentDepthColorManagerForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(236, 541);
			this.Controls.Add(this.pnlSell);
			this.Controls.Add(this.pnlPrice);
			this.Controls.Add(this.pnlBuy);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
			this.Name = "InstrumentDepthColorManagerForm";
			this.Text = "Edit Colors";
			this.pnlSell.ResumeLayout(false);
			this.pnlAsk3.ResumeLayout(false);
			this.pnlPrice.ResumeLayout(false);
			this.pnlPrice.PerformLayout();
			this.pnlBuy.ResumeLayout(false);
			this.pnlBid1.ResumeLayout(false);
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);
		}

		#endregion

		private Button btnEdit;
		private Panel pnlSell;
		private Panel pnlPrice;
		private Label lblPrice;
		private Panel pnlBuy;
		private Panel pnlBid1;
		private Panel pnlBid2;
		private Panel panel1;
		private Panel pnlAsk3;
		private Panel pnlAsk1;
		private Panel pnlAsk2;
		private Panel pnlBid3;
		private Panel panel2;
		private Button btnSave;
		private Label lblAskFore;
		private Label lblBidFore;
    private Button btnSaveToAll;
	}
}
