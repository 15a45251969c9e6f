namespace BRINENOR.GK3.Forms
{
    partial class WorkspaceCentralForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose( bool disposing )
        {
            if ( disposing && ( components != null ) )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle contactsCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle workspacesCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tpMyWorkspaces = new System.Windows.Forms.TabPage();
            this.pbMyWorkspaces = new System.Windows.Forms.ProgressBar();
            this.lvMyWorkspaces = new System.Windows.Forms.ListView();
            this.colworkspaceName = new System.Windows.Forms.ColumnHeader();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.btnOpenMyWorkspace = new System.Windows.Forms.Button();
            this.btnDeleteWorkspace = new System.Windows.Forms.Button();
            this.tpContactWorkspaces = new System.Windows.Forms.TabPage();
            this.pbContactWorkspaces = new System.Windows.Forms.ProgressBar();
            this.flowLayoutPanel2 = new System.Windows.Forms.FlowLayoutPanel();
            this.btnOpenContactWorkspace = new System.Windows.Forms.Button();
            this.lvContactWorkspaces = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.tpShareWorkspaces = new System.Windows.Forms.TabPage();
            this.panel3 = new System.Windows.Forms.Panel();
            this.pbMyWorkspacesShared = new System.Windows.Forms.ProgressBar();
            this.pbContacts = new System.Windows.Forms.ProgressBar();
            this.dgvContacts = new System.Windows.Forms.DataGridView();
            this.nameDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.contactDataItemBindingSource = new System.Windows.Forms.BindingSource( this.components );
            this.dgvSharedWorkspaces = new System.Windows.Forms.DataGridView();
            this.nameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.userWorkspaceDataItemBindingSource = new System.Windows.Forms.BindingSource( this.components );
            this.flowLayoutPanel3 = new System.Windows.Forms.FlowLayoutPanel();
            this.btnShare = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnRefresh = new System.Windows.Forms.Button();
            this.gbLocalWorkspace = new System.Windows.Forms.GroupBox();
            this.btnOpenLocalWorkspace = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.bwMyWorkspaces = new System.ComponentModel.BackgroundWorker();
            this.bwContactWorkspaces = new System.ComponentModel.BackgroundWorker();
            this.bwContacts = new System.ComponentModel.BackgroundWorker();
            this.bwWorkspaceContacts = new System.ComponentModel.BackgroundWorker();
            this.tabControl.SuspendLayout();
            this.tpMyWorkspaces.SuspendLayout();
            this.flowLayoutPanel1.SuspendLayout();
            this.tpContactWorkspaces.SuspendLayout();
            this.flowLayoutPanel2.SuspendLayout();
            this.tpShareWorkspaces.SuspendLayout();
            this.panel3.SuspendLayout();
            ( (System.ComponentModel.ISupportInitialize)( this.dgvContacts ) ).BeginInit();
            ( (System.ComponentModel.ISupportInitialize)( this.contactDataItemBindingSource ) ).BeginInit();
            ( (System.ComponentModel.ISupportInitialize)( this.dgvSharedWorkspaces ) ).BeginInit();
            ( (System.ComponentModel.ISupportInitialize)( this.userWorkspaceDataItemBindingSource ) ).BeginInit();
            this.flowLayoutPanel3.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.gbLocalWorkspace.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControl
            // 
            this.tabControl.Controls.Add( this.tpMyWorkspaces );
            this.tabControl.Controls.Add( this.tpContactWorkspaces );
            this.tabControl.Controls.Add( this.tpShareWorkspaces );
            this.tabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabControl.Location = new System.Drawing.Point( 0, 0 );
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size( 426, 351 );
            this.tabControl.TabIndex = 8;
            this.tabControl.Selecting += new System.Windows.Forms.TabControlCancelEventHandler( this.tabControl_Selecting );
            // 
            // tpMyWorkspaces
            // 
            this.tpMyWorkspaces.Controls.Add( this.pbMyWorkspaces );
            this.tpMyWorkspaces.Controls.Add( this.lvMyWorkspaces );
            this.tpMyWorkspaces.Controls.Add( this.flowLayoutPanel1 );
            this.tpMyWorkspaces.Location = new System.Drawing.Point( 4, 22 );
            this.tpMyWorkspaces.Name = "tpMyWorkspaces";
            this.tpMyWorkspaces.Padding = new System.Windows.Forms.Padding( 3 );
            this.tpMyWorkspaces.Size = new System.Drawing.Size( 418, 325 );
            this.tpMyWorkspaces.TabIndex = 0;
            this.tpMyWorkspaces.Text = "My Remote Workspaces";
            this.tpMyWorkspaces.UseVisualStyleBackColor = true;
            // 
            // pbMyWorkspaces
            // 
            this.pbMyWorkspaces.Location = new System.Drawing.Point( 80, 127 );
            this.pbMyWorkspaces.Name = "pbMyWorkspaces";
            this.pbMyWorkspaces.Size = new System.Drawing.Size( 257, 23 );
            this.pbMyWorkspaces.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.pbMyWorkspaces.TabIndex = 4;
            this.pbMyWorkspaces.Visible = false;
            // 
            // lvMyWorkspaces
            // 
            this.lvMyWorkspaces.Columns.AddRange( new System.Windows.Forms.ColumnHeader[] {
            this.colworkspaceName} );
            this.lvMyWorkspaces.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvMyWorkspaces.FullRowSelect = true;
            this.lvMyWorkspaces.Location = new System.Drawing.Point( 3, 3 );
            this.lvMyWorkspaces.MultiSelect = false;
            this.lvMyWorkspaces.Name = "lvMyWorkspaces";
            this.lvMyWorkspaces.Size = new System.Drawing.Size( 412, 290 );
            this.lvMyWorkspaces.TabIndex = 0;
            this.lvMyWorkspaces.UseCompatibleStateImageBehavior = false;
            this.lvMyWorkspaces.View = System.Windows.Forms.View.Details;
            // 
            // colworkspaceName
            // 
            this.colworkspaceName.Text = "Available Workspaces";
            this.colworkspaceName.Width = 380;
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.AutoSize = true;
            this.flowLayoutPanel1.Controls.Add( this.btnOpenMyWorkspace );
            this.flowLayoutPanel1.Controls.Add( this.btnDeleteWorkspace );
            this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            this.flowLayoutPanel1.Location = new System.Drawing.Point( 3, 293 );
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size( 412, 29 );
            this.flowLayoutPanel1.TabIndex = 3;
            // 
            // btnOpenMyWorkspace
            // 
            this.btnOpenMyWorkspace.Location = new System.Drawing.Point( 307, 3 );
            this.btnOpenMyWorkspace.Name = "btnOpenMyWorkspace";
            this.btnOpenMyWorkspace.Size = new System.Drawing.Size( 102, 23 );
            this.btnOpenMyWorkspace.TabIndex = 2;
            this.btnOpenMyWorkspace.Text = "Open";
            this.btnOpenMyWorkspace.UseVisualStyleBackColor = true;
            this.btnOpenMyWorkspace.Click += new System.EventHandler( this.btnOpenMyWorkspace_Click );
            // 
            // btnDeleteWorkspace
            // 
            this.btnDeleteWorkspace.Location = new System.Drawing.Point( 205, 3 );
            this.btnDeleteWorkspace.Name = "btnDeleteWorkspace";
            this.btnDeleteWorkspace.Size = new System.Drawing.Size( 96, 23 );
            this.btnDeleteWorkspace.TabIndex = 3;
            this.btnDeleteWorkspace.Text = "Delete";
            this.btnDeleteWorkspace.UseVisualStyleBackColor = true;
            this.btnDeleteWorkspace.Click += new System.EventHandler( this.btnDeleteWorkspace_Click );
            // 
            // tpContactWorkspaces
            // 
            this.tpContactWorkspaces.Controls.Add( this.pbContactWorkspaces );
            this.tpContactWorkspaces.Controls.Add( this.flowLayoutPanel2 );
            this.tpContactWorkspaces.Controls.Add( this.lvContactWorkspaces );
            this.tpContactWorkspaces.Location = new System.Drawing.Point( 4, 22 );
            this.tpContactWorkspaces.Name = "tpContactWorkspaces";
            this.tpContactWorkspaces.Padding = new System.Windows.Forms.Padding( 3 );
            this.tpContactWorkspaces.Size = new System.Drawing.Size( 418, 325 );
            this.tpContactWorkspaces.TabIndex = 1;
            this.tpContactWorkspaces.Text = "Contact Workspaces";
            this.tpContactWorkspaces.UseVisualStyleBackColor = true;
            // 
            // pbContactWorkspaces
            // 
            this.pbContactWorkspaces.Location = new System.Drawing.Point( 80, 127 );
            this.pbContactWorkspaces.Name = "pbContactWorkspaces";
            this.pbContactWorkspaces.Size = new System.Drawing.Size( 257, 23 );
            this.pbContactWorkspaces.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.pbContactWorkspaces.TabIndex = 5;
            this.pbContactWorkspaces.Visible = false;
            // 
            // flowLayoutPanel2
            // 
            this.flowLayoutPanel2.AutoSize = true;
            this.flowLayoutPanel2.Controls.Add( this.btnOpenContactWorkspace );
            this.flowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            this.flowLayoutPanel2.Location = new System.Drawing.Point( 3, 293 );
            this.flowLayoutPanel2.Name = "flowLayoutPanel2";
            this.flowLayoutPanel2.Size = new System.Drawing.Size( 412, 29 );
            this.flowLayoutPanel2.TabIndex = 4;
            // 
            // btnOpenContactWorkspace
            // 
            this.btnOpenContactWorkspace.Location = new System.Drawing.Point( 307, 3 );
            this.btnOpenContactWorkspace.Name = "btnOpenContactWorkspace";
            this.btnOpenContactWorkspace.Size = new System.Drawing.Size( 102, 23 );
            this.btnOpenContactWorkspace.TabIndex = 2;
            this.btnOpenContactWorkspace.Text = "Open";
            this.btnOpenContactWorkspace.UseVisualStyleBackColor = true;
            this.btnOpenContactWorkspace.Click += new System.EventHandler( this.btnOpenContactWorkspace_Click );
            // 
            // lvContactWorkspaces
            // 
            this.lvContactWorkspaces.Columns.AddRange( new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1} );
            this.lvContactWorkspaces.FullRowSelect = true;
            this.lvContactWorkspaces.Location = new System.Drawing.Point( 3, 3 );
            this.lvContactWorkspaces.MultiSelect = false;
            this.lvContactWorkspaces.Name = "lvContactWorkspaces";
            this.lvContactWorkspaces.Size = new System.Drawing.Size( 412, 298 );
            this.lvContactWorkspaces.TabIndex = 1;
            this.lvContactWorkspaces.UseCompatibleStateImageBehavior = false;
            this.lvContactWorkspaces.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "Available Workspaces";
            this.columnHeader1.Width = 380;
            // 
            // tpShareWorkspaces
            // 
            this.tpShareWorkspaces.Controls.Add( this.panel3 );
            this.tpShareWorkspaces.Controls.Add( this.flowLayoutPanel3 );
            this.tpShareWorkspaces.Location = new System.Drawing.Point( 4, 22 );
            this.tpShareWorkspaces.Name = "tpShareWorkspaces";
            this.tpShareWorkspaces.Size = new System.Drawing.Size( 418, 325 );
            this.tpShareWorkspaces.TabIndex = 2;
            this.tpShareWorkspaces.Text = "Share Workspaces";
            this.tpShareWorkspaces.UseVisualStyleBackColor = true;
            // 
            // panel3
            // 
            this.panel3.Controls.Add( this.pbMyWorkspacesShared );
            this.panel3.Controls.Add( this.pbContacts );
            this.panel3.Controls.Add( this.dgvContacts );
            this.panel3.Controls.Add( this.dgvSharedWorkspaces );
            this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel3.Location = new System.Drawing.Point( 0, 0 );
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size( 418, 296 );
            this.panel3.TabIndex = 6;
            // 
            // pbMyWorkspacesShared
            // 
            this.pbMyWorkspacesShared.Location = new System.Drawing.Point( 3, 127 );
            this.pbMyWorkspacesShared.Name = "pbMyWorkspacesShared";
            this.pbMyWorkspacesShared.Size = new System.Drawing.Size( 204, 23 );
            this.pbMyWorkspacesShared.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.pbMyWorkspacesShared.TabIndex = 9;
            this.pbMyWorkspacesShared.Visible = false;
            // 
            // pbContacts
            // 
            this.pbContacts.Location = new System.Drawing.Point( 219, 127 );
            this.pbContacts.Name = "pbContacts";
            this.pbContacts.Size = new System.Drawing.Size( 196, 23 );
            this.pbContacts.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.pbContacts.TabIndex = 8;
            this.pbContacts.Visible = false;
            // 
            // dgvContacts
            // 
            this.dgvContacts.AllowUserToResizeRows = false;
            this.dgvContacts.AutoGenerateColumns = false;
            this.dgvContacts.BackgroundColor = System.Drawing.Color.White;
            this.dgvContacts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvContacts.Columns.AddRange( new System.Windows.Forms.DataGridViewColumn[] {
            this.nameDataGridViewTextBoxColumn1} );
            this.dgvContacts.DataSource = this.contactDataItemBindingSource;
            contactsCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            contactsCellStyle.BackColor = System.Drawing.SystemColors.Window;
            contactsCellStyle.Font = new System.Drawing.Font( "Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0 );
            contactsCellStyle.ForeColor = System.Drawing.SystemColors.ControlText;
            contactsCellStyle.SelectionBackColor = System.Drawing.Color.Khaki;
            contactsCellStyle.SelectionForeColor = System.Drawing.Color.Black;
            contactsCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvContacts.DefaultCellStyle = contactsCellStyle;
            this.dgvContacts.Dock = System.Windows.Forms.DockStyle.Right;
            this.dgvContacts.GridColor = System.Drawing.Color.FromArgb( 240, 240, 240 );
            this.dgvContacts.Location = new System.Drawing.Point( 216, 0 );
            this.dgvContacts.Name = "dgvContacts";
            this.dgvContacts.RowHeadersVisible = false;
            this.dgvContacts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvContacts.Size = new System.Drawing.Size( 202, 296 );
            this.dgvContacts.TabIndex = 7;
            this.dgvContacts.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler( this.dgvContacts_CellFormatting );
            this.dgvContacts.SelectionChanged += new System.EventHandler( this.dgvContacts_SelectionChanged );
            // 
            // nameDataGridViewTextBoxColumn1
            // 
            this.nameDataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.nameDataGridViewTextBoxColumn1.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn1.HeaderText = "Available Contacts";
            this.nameDataGridViewTextBoxColumn1.Name = "nameDataGridViewTextBoxColumn1";
            this.nameDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // contactDataItemBindingSource
            // 
            this.contactDataItemBindingSource.DataSource = typeof( ContactDataItem );
            // 
            // dgvSharedWorkspaces
            // 
            this.dgvSharedWorkspaces.AllowUserToResizeRows = false;
            this.dgvSharedWorkspaces.AutoGenerateColumns = false;
            this.dgvSharedWorkspaces.BackgroundColor = System.Drawing.Color.White;
            this.dgvSharedWorkspaces.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvSharedWorkspaces.Columns.AddRange( new System.Windows.Forms.DataGridViewColumn[] {
            this.nameDataGridViewTextBoxColumn} );
            this.dgvSharedWorkspaces.DataSource = this.userWorkspaceDataItemBindingSource;
            workspacesCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            workspacesCellStyle.BackColor = System.Drawing.SystemColors.Window;
            workspacesCellStyle.Font = new System.Drawing.Font( "Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0 );
            workspacesCellStyle.ForeColor = System.Drawing.SystemColors.ControlText;
            workspacesCellStyle.SelectionBackColor = System.Drawing.Color.Khaki;
            workspacesCellStyle.SelectionForeColor = System.Drawing.Color.Black;
            workspacesCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvSharedWorkspaces.DefaultCellStyle = workspacesCellStyle;
            this.dgvSharedWorkspaces.Dock = System.Windows.Forms.DockStyle.Left;
            this.dgvSharedWorkspaces.GridColor = System.Drawing.Color.FromArgb( 240, 240, 240 );
            this.dgvSharedWorkspaces.Location = new System.Drawing.Point( 0, 0 );
            this.dgvSharedWorkspaces.Name = "dgvSharedWorkspaces";
            this.dgvSharedWorkspaces.RowHeadersVisible = false;
            this.dgvSharedWorkspaces.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvSharedWorkspaces.Size = new System.Drawing.Size( 210, 296 );
            this.dgvSharedWorkspaces.TabIndex = 6;
            this.dgvSharedWorkspaces.SelectionChanged += new System.EventHandler( this.dgvSharedWorkspaces_SelectionChanged );
            // 
            // nameDataGridViewTextBoxColumn
            // 
            this.nameDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.nameDataGridViewTextBoxColumn.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn.HeaderText = "Available Workspaces";
            this.nameDataGridViewTextBoxColumn.Name = "nameDataGridViewTextBoxColumn";
            this.nameDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // userWorkspaceDataItemBindingSource
            // 
            this.userWorkspaceDataItemBindingSource.DataSource = typeof( UserWorkspaceDataItem );
            // 
            // flowLayoutPanel3
            // 
            this.flowLayoutPanel3.AutoSize = true;
            this.flowLayoutPanel3.Controls.Add( this.btnShare );
            this.flowLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanel3.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            this.flowLayoutPanel3.Location = new System.Drawing.Point( 0, 296 );
            this.flowLayoutPanel3.Name = "flowLayoutPanel3";
            this.flowLayoutPanel3.Size = new System.Drawing.Size( 418, 29 );
            this.flowLayoutPanel3.TabIndex = 4;
            // 
            // btnShare
            // 
            this.btnShare.Location = new System.Drawing.Point( 219, 3 );
            this.btnShare.Name = "btnShare";
            this.btnShare.Size = new System.Drawing.Size( 196, 23 );
            this.btnShare.TabIndex = 2;
            this.btnShare.Text = "Share";
            this.btnShare.UseVisualStyleBackColor = true;
            this.btnShare.Click += new System.EventHandler( this.btnShare_Click );
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.Color.Gainsboro;
            this.panel1.Controls.Add( this.tabControl );
            this.panel1.Controls.Add( this.panel2 );
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point( 10, 10 );
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size( 426, 423 );
            this.panel1.TabIndex = 0;
            // 
            // panel2
            // 
            this.panel2.Controls.Add( this.btnRefresh );
            this.panel2.Controls.Add( this.gbLocalWorkspace );
            this.panel2.Controls.Add( this.btnClose );
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Location = new System.Drawing.Point( 0, 351 );
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size( 426, 72 );
            this.panel2.TabIndex = 9;
            // 
            // btnRefresh
            // 
            this.btnRefresh.Location = new System.Drawing.Point( 179, 25 );
            this.btnRefresh.Name = "btnRefresh";
            this.btnRefresh.Size = new System.Drawing.Size( 129, 23 );
            this.btnRefresh.TabIndex = 8;
            this.btnRefresh.Text = "Refresh Remote Data";
            this.btnRefresh.UseVisualStyleBackColor = true;
            this.btnRefresh.Click += new System.EventHandler( this.btnRefresh_Click );
            // 
            // gbLocalWorkspace
            // 
            this.gbLocalWorkspace.Controls.Add( this.btnOpenLocalWorkspace );
            this.gbLocalWorkspace.Location = new System.Drawing.Point( 7, 6 );
            this.gbLocalWorkspace.Name = "gbLocalWorkspace";
            this.gbLocalWorkspace.Size = new System.Drawing.Size( 166, 52 );
            this.gbLocalWorkspace.TabIndex = 6;
            this.gbLocalWorkspace.TabStop = false;
            this.gbLocalWorkspace.Text = "Local Workspaces";
            // 
            // btnOpenLocalWorkspace
            // 
            this.btnOpenLocalWorkspace.Location = new System.Drawing.Point( 6, 18 );
            this.btnOpenLocalWorkspace.Name = "btnOpenLocalWorkspace";
            this.btnOpenLocalWorkspace.Size = new System.Drawing.Size( 154, 25 );
            this.btnOpenLocalWorkspace.TabIndex = 3;
            this.btnOpenLocalWorkspace.Text = "Browse";
            this.btnOpenLocalWorkspace.UseVisualStyleBackColor = true;
            this.btnOpenLocalWorkspace.Click += new System.EventHandler( this.btnOpenLocalWorkspace_Click );
            // 
            // btnClose
            // 
            this.btnClose.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point( 314, 25 );
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size( 102, 23 );
            this.btnClose.TabIndex = 7;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler( this.btnClose_Click );
            // 
            // bwMyWorkspaces
            // 
            this.bwMyWorkspaces.DoWork += new System.ComponentModel.DoWorkEventHandler( this.bwMyWorkspaces_DoWork );
            this.bwMyWorkspaces.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler( this.bwMyWorkspaces_RunWorkerCompleted );
            // 
            // bwContactWorkspaces
            // 
            this.bwContactWorkspaces.DoWork += new System.ComponentModel.DoWorkEventHandler( this.bwContactWorkspaces_DoWork );
            this.bwContactWorkspaces.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler( this.bwContactWorkspaces_RunWorkerCompleted );
            // 
            // bwContacts
            // 
            this.bwContacts.DoWork += new System.ComponentModel.DoWorkEventHandler( this.bwContacts_DoWork );
            this.bwContacts.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler( this.bwContacts_RunWorkerCompleted );
            // 
            // bwWorkspaceContacts
            // 
            this.bwWorkspaceContacts.DoWork += new System.ComponentModel.DoWorkEventHandler( this.bwWorkspaceContacts_DoWork );
            this.bwWorkspaceContacts.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler( this.bwWorkspaceContacts_RunWorkerCompleted );
            // 
            // WorkspaceCentralForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb( 50, 50, 50 );
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size( 446, 443 );
            this.Controls.Add( this.panel1 );
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "WorkspaceCentralForm";
            this.Padding = new System.Windows.Forms.Padding( 10 );
            this.Text = "Workspace Central";
            this.tabControl.ResumeLayout( false );
            this.tpMyWorkspaces.ResumeLayout( false );
            this.tpMyWorkspaces.PerformLayout();
            this.flowLayoutPanel1.ResumeLayout( false );
            this.tpContactWorkspaces.ResumeLayout( false );
            this.tpContactWorkspaces.PerformLayout();
            this.flowLayoutPanel2.ResumeLayout( false );
            this.tpShareWorkspaces.ResumeLayout( false );
            this.tpShareWorkspaces.PerformLayout();
            this.panel3.ResumeLayout( false );
            ( (System.ComponentModel.ISupportInitialize)( this.dgvContacts ) ).EndInit();
            ( (System.ComponentModel.ISupportInitialize)( this.contactDataItemBindingSource ) ).EndInit();
            ( (System.ComponentModel.ISupportInitialize)( this.dgvSharedWorkspaces ) ).EndInit();
            ( (System.ComponentModel.ISupportInitialize)( this.userWorkspaceDataItemBindingSource ) ).EndInit();
            this.flowLayoutPanel3.ResumeLayout( false );
            this.panel1.ResumeLayout( false );
            this.panel2.ResumeLayout( false );
            this.gbLocalWorkspace.ResumeLayout( false );
            this.ResumeLayout( false );
        }

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.GroupBox gbLocalWorkspace;
        private System.Windows.Forms.Button btnOpenLocalWorkspace;
        private System.Windows.Forms.ListView lvMyWorkspaces;
        private System.Windows.Forms.ColumnHeader colworkspaceName;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private System.Windows.Forms.Button btnOpenMyWorkspace;
        private System.Windows.Forms.Button btnDeleteWorkspace;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.ListView lvContactWorkspaces;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel2;
        private System.Windows.Forms.Button btnOpenContactWorkspace;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel3;
        private System.Windows.Forms.Button btnShare;
        private System.Windows.Forms.DataGridView dgvContacts;
        private System.Windows.Forms.DataGridView dgvSharedWorkspaces;
        private System.Windows.Forms.DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn1;
        private System.Windows.Forms.BindingSource contactDataItemBindingSource;
        private System.Windows.Forms.DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private System.Windows.Forms.BindingSource userWorkspaceDataItemBindingSource;
        private System.Windows.Forms.TabPage tpMyWorkspaces;
        private System.Windows.Forms.TabPage tpContactWorkspaces;
        private System.Windows.Forms.TabPage tpShareWorkspaces;
        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.Button btnRefresh;
        private System.Windows.Forms.ProgressBar pbMyWorkspaces;
        private System.ComponentModel.BackgroundWorker bwMyWorkspaces;
        private System.ComponentModel.BackgroundWorker bwContactWorkspaces;
        private System.ComponentModel.BackgroundWorker bwContacts;
        private System.Windows.Forms.ProgressBar pbContactWorkspaces;
        private System.Windows.Forms.ProgressBar pbContacts;
        private System.Windows.Forms.ProgressBar pbMyWorkspacesShared;
        private System.ComponentModel.BackgroundWorker bwWorkspaceContacts;
    }
}
