namespace BRINENOR.GK3.InstrumentExplorer
{
   internal partial class InstrumentExplorerControl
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
         if (disposing && (components != null)) {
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
         this.tcFacets = new System.Windows.Forms.TabControl();
         this.SuspendLayout();
         // 
         // tcFacets
         // 
         this.tcFacets.Dock = System.Windows.Forms.DockStyle.Fill;
         this.tcFacets.Location = new System.Drawing.Point(0, 0);
         this.tcFacets.Name = "tcFacets";
         this.tcFacets.SelectedIndex = 0;
         this.tcFacets.Size = new System.Drawing.Size(499, 211);
         this.tcFacets.TabIndex = 0;
         this.tcFacets.SelectedIndexChanged += new System.EventHandler(this.tcFacets_SelectedIndexChanged);
         // 
         // InstrumentExplorerControl
         // 
         this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.AutoScroll = true;
         this.Controls.Add(this.tcFacets);
         this.Name = "InstrumentExplorer";
         this.Size = new System.Drawing.Size(499, 211);
         this.Load += new System.EventHandler(this.InstrumentSubscriber_Load);
         this.ResumeLayout(false);
      }

      #endregion

      private System.Windows.Forms.TabControl tcFacets;
   }
}
