/*
 * Lets the user choose a workspace to open (one of their own remote workspaces, one shared by a
 * contact, or a local one) and share or unshare their own workspaces with contacts. Four
 * BackgroundWorkers fetch lists through Program.UserSession. Each DoWork stores its result in an
 * array field, and the matching RunWorkerCompleted handler hides the progress bar and rebuilds the
 * list view or grid from that array. Data loads when the form is built, when a tab whose data is
 * still null is selected, or on Refresh. The open and close handlers set Result, WorkspaceSource,
 * Workspace and WorkspaceID before calling Close, so these properties hold the outcome once the
 * form is closed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using static JALVANEX.UserSession;

namespace BRINENOR.GK3.Forms
{
    partial class WorkspaceCentralForm : Form
    {
        /// <summary>
        /// Null until the first successful download; tabControl_Selecting treats null as "not
        /// loaded yet". A failed download leaves the previous value in place.
        /// </summary>
        private UserWorkspace[] _myWorkspaceArray;
        private SharedWorkspace[] _contactWorkspaceArray;
        private Contact[] _contactArray;

        /// <summary>
        /// Rebuilt on every PopulateMyWorkspaceList call and bound straight to dgvSharedWorkspaces,
        /// replacing the designer's binding source.
        /// </summary>
        private BindingList<UserWorkspaceDataItem> _myWorkspaceList;
        /// <summary>
        /// Rebuilt by PopulateContactList; bwWorkspaceContacts_DoWork sets the IsSharedWith flag on
        /// these items for the currently selected workspace.
        /// </summary>
        private BindingList<ContactDataItem> _contactList;

        private MainForm _owner;

        /// <summary>
        /// Index of the workspace row whose contacts are being fetched, restored as the selection
        /// while that fetch is running.
        /// </summary>
        private int _selectedRow;

        /// <summary>
        /// Re-entrancy guard: changing row.Selected inside dgvSharedWorkspaces_SelectionChanged
        /// raises that event again.
        /// </summary>
        private bool _selectionChanging;

        public int WorkspaceID
        {
            get;
            private set;
        }

        /// <summary>
        /// For contact workspaces this holds the SharedWorkspace taken from the list view item's
        /// Tag.
        /// </summary>
        public UserWorkspace Workspace
        {
            get;
            private set;
        }

        public WorkspaceSource WorkspaceSource
        {
            get;
            set;
        }

        /// <summary>
        /// CreateHandle sets this to Close, so closing from the title bar reports Close unless an
        /// open button has already set it.
        /// </summary>
        public WorkspaceCentralDialogResult Result
        {
            get;
            private set;
        }

        public WorkspaceCentralForm( MainForm owner )
        {
            InitializeComponent();

            // The first tab is shown without raising Selecting, so its data is requested here
            // instead.
            bwMyWorkspaces.RunWorkerAsync();

            _owner = owner;
            _owner.AllowOpenWorkspaceChanged += MainForm_AllowOpenWorkspaceChanged;

            // When opening is disallowed at this point, the double-click handlers are never
            // attached, and nothing re-enables the buttons later.
            if ( !_owner.AllowOpenWorkspace )
            {
                btnOpenMyWorkspace.Enabled = false;
                btnOpenLocalWorkspace.Enabled = false;
                btnOpenContactWorkspace.Enabled = false;
            }
            else
            {
                lvMyWorkspaces.DoubleClick += btnOpenMyWorkspace_Click;
                lvContactWorkspaces.DoubleClick += btnOpenContactWorkspace_Click;
            }
        }

        /// <summary>
        /// Reacts only to opening becoming disallowed, then unsubscribes, so a later switch back to
        /// allowed goes unnoticed here. The open handlers still check AllowOpenWorkspace
        /// themselves.
        /// </summary>
        void MainForm_AllowOpenWorkspaceChanged( object sender, EventArgs e )
        {
            if ( !_owner.AllowOpenWorkspace )
            {
                _owner.AllowOpenWorkspaceChanged -= MainForm_AllowOpenWorkspaceChanged;

                btnOpenMyWorkspace.Enabled = false;
                btnOpenLocalWorkspace.Enabled = false;
                btnOpenContactWorkspace.Enabled = false;
            }
        }

        void btnOpenLocalWorkspace_Click( object sender, EventArgs e )
        {
            Result = WorkspaceCentralDialogResult.Local;
            WorkspaceSource = WorkspaceSource.Local;
            Close();
        }

        void btnClose_Click( object sender, EventArgs e )
        {
            Result = WorkspaceCentralDialogResult.Close;
            Close();
        }

        private void btnDeleteWorkspace_Click( object sender, EventArgs e )
        {
            if ( lvMyWorkspaces.SelectedItems.Count == 0 )
            {
                return;
            }

            var workspaceName = lvMyWorkspaces.SelectedItems[ 0 ].Text;

            DialogResult result = MessageBox.Show( this, 
                                                   @"Are you sure you want to delete workspace """ + workspaceName + @"""?", 
                                                   @"Delete Remote Workspace", 
                                                   MessageBoxButtons.YesNo, 
                                                   MessageBoxIcon.Warning, 
                                                   MessageBoxDefaultButton.Button2 );

            if ( result != DialogResult.Yes )
            {
                return;
            }

            // The ID is looked up from the workspace behind the selected row, and the ID stays 0
            // if no workspace matches.
            int selectedWorkspaceID = 0;
            for ( int i = 0; i < _myWorkspaceArray.Count(); i++ )
            {
                if ( !ReferenceEquals( _myWorkspaceArray[ i ], lvMyWorkspaces.SelectedItems[ 0 ].Tag ) )
                {
                    continue;
                }

                selectedWorkspaceID = _myWorkspaceArray[ i ].workspaceID;
                break;
            }

            try
            {
                string error;
                // The error text is ignored. Only the list view row is removed on success;
                // _myWorkspaceArray and the share grid keep the workspace until the next download.
                if ( Program.UserSession.DeleteWorkspace( selectedWorkspaceID, out error ) )
                {
                    lvMyWorkspaces.SelectedItems[ 0 ].Remove();
                }
            } 
            catch ( Exception ex )
            {
                MessageBox.Show( this, @"Error deleting workspace: " + ex.Message );
            }
        }

        protected override void CreateHandle()
        {
            base.CreateHandle();

            Result = WorkspaceCentralDialogResult.Close;
        }

        /// <summary>
        /// Each worker starts only when idle, because calling RunWorkerAsync on a busy
        /// BackgroundWorker throws InvalidOperationException.
        /// </summary>
        public void RefreshAllData()
        {
            if ( !bwMyWorkspaces.IsBusy )
            {
                bwMyWorkspaces.RunWorkerAsync();
            }

            if ( !bwContactWorkspaces.IsBusy )
            {
                bwContactWorkspaces.RunWorkerAsync();
            }

            if ( !bwContacts.IsBusy )
            {
                bwContacts.RunWorkerAsync();
            }
        }

        /// <summary>
        /// Fills both the "My Remote Workspaces" list and the share grid from the same array. A
        /// null or empty array gives a disabled list with a placeholder row that has no Tag. The
        /// grid ends up empty for both null and empty arrays.
        /// </summary>
        public void PopulateMyWorkspaceList()
        {
            lvMyWorkspaces.Items.Clear();
            if ( _myWorkspaceArray == null || _myWorkspaceArray.Length == 0 )
            {
                lvMyWorkspaces.Items.Add( @"No saved workspaces" );
                lvMyWorkspaces.Enabled = false;
            }
            else
            {
                lvMyWorkspaces.Enabled = true;
                foreach ( UserWorkspace ws in _myWorkspaceArray.ToList() )
                {
                    lvMyWorkspaces.Items.Add( new ListViewItem { Tag = ws, Text = ws.name } );
                }
            }

            _myWorkspaceList = new BindingList<UserWorkspaceDataItem>();
            dgvSharedWorkspaces.DataSource = _myWorkspaceList;

            if ( _myWorkspaceArray == null )
            {
                return;
            }

            foreach ( UserWorkspace ws in _myWorkspaceArray.ToList() )
            {
                _myWorkspaceList.Add( new UserWorkspaceDataItem( ws, false ) );
            }
        }

        /// <summary>
        /// Same pattern as PopulateMyWorkspaceList, but with no grid to fill.
        /// </summary>
        public void PopulateContactWorkspaceList()
        {
            lvContactWorkspaces.Items.Clear();
            if ( _contactWorkspaceArray == null || _contactWorkspaceArray.Length == 0 )
            {
                lvContactWorkspaces.Items.Clear();
                lvContactWorkspaces.Items.Add( @"There are no available workspaces shared by contacts" );
                lvContactWorkspaces.Enabled = false;
            }
            else
            {
                lvContactWorkspaces.Enabled = true;
                foreach ( var ws in _contactWorkspaceArray.ToList() )
                {
                    lvContactWorkspaces.Items.Add( new ListViewItem { Tag = ws, Text = ws.name } );
                }
            }
        }

        public void PopulateContactList()
        {
            // The list is always replaced, so the null test below effectively checks _contactArray
            // alone. With no contacts downloaded, the grid's DataSource is left as it was.
            _contactList = new BindingList<ContactDataItem>();

            if ( _contactList == null || _contactArray == null )
            {
                return;
            }

            dgvContacts.DataSource = _contactList;

            foreach ( Contact contact in _contactArray.ToList() )
            {
                _contactList.Add( new ContactDataItem( contact ) );
            }
        }

        /// <summary>
        /// Runs on the worker thread. The error string is ignored, and an exception leaves the
        /// array unchanged, so a null array is fetched again the next time its tab is selected.
        /// </summary>
        private void DownloadMyWorkspaceData()
        {
            try
            {
                string error;
                _myWorkspaceArray = Program.UserSession.GetWorkspaceList( out error );
            }
            catch ( Exception ex )
            {
                MessageBox.Show( this, @"Failed to retrieve my workspace list: " + ex.Message );
            }
        }

        private void DownloadContactWorkspaceData()
        {
            try
            {
                string error;
                _contactWorkspaceArray = Program.UserSession.GetSharedWorkspaceList( out error );
            }
            catch ( Exception ex )
            {
                MessageBox.Show( this, @"Failed to retrieve contact workspace list: " + ex.Message );
            }
        }

        private void DownloadContactData()
        {
            try
            {
                string error;
                _contactArray = Program.UserSession.GetContactList( out error );
            }
            catch ( Exception ex )
            {
                MessageBox.Show( this, @"Failed to retrieve contact list: " + ex.Message );
            }
        }

        /// <summary>
        /// Touches controls, so it must run on the UI thread.
        /// </summary>
        public void UpdateWorkspaceList( UserWorkspace[] workspaces )
        {
            _myWorkspaceArray = workspaces;
            PopulateMyWorkspaceList();
        }

        private void btnOpenContactWorkspace_Click( object sender, EventArgs e )
        {
            // The double-click path ends here too, so a click on empty space or a disallowed open
            // does nothing.
            if ( lvContactWorkspaces.SelectedItems.Count <= 0 ||
                 _owner.AllowOpenWorkspace == false )
            {
                return;
            }

            Workspace = lvContactWorkspaces.SelectedItems[ 0 ].Tag as SharedWorkspace;
            WorkspaceID = Workspace.workspaceID;
            Result = WorkspaceCentralDialogResult.Open;
            WorkspaceSource = WorkspaceSource.Friend;

            Close();
        }

        private void btnOpenMyWorkspace_Click( object sender, EventArgs e )
        {
            if ( lvMyWorkspaces.SelectedItems.Count <= 0 ||
                 _owner.AllowOpenWorkspace == false )
            {
                return;
            }

            Workspace = lvMyWorkspaces.SelectedItems[ 0 ].Tag as UserWorkspace;
            WorkspaceID = Workspace.workspaceID;
            Result = WorkspaceCentralDialogResult.Open;
            WorkspaceSource = WorkspaceSource.Remote;

            Close();
        }

        private void btnShare_Click( object sender, EventArgs e )
        {
            // dgvContacts is hidden while bwWorkspaceContacts runs, so sharing is blocked until
            // the flags for the selected workspace are known.
            if ( dgvContacts.SelectedRows.Count == 0 || 
                 dgvSharedWorkspaces.SelectedRows.Count == 0 || 
                 dgvContacts.Visible == false )
            {
                return;
            }

            var contactSelected = dgvContacts.SelectedRows[ 0 ].DataBoundItem as ContactDataItem;
            var workspaceSelected = dgvSharedWorkspaces.SelectedRows[ 0 ].DataBoundItem as UserWorkspaceDataItem;

            string error;
            bool isSharedWith = false;
            try
            {
                // The button text decides the action: "Share" calls ShareWorkspace, anything else
                // calls UnshareWorkspace.
                if ( btnShare.Text == @"Share" )
                {
                    isSharedWith = Program.UserSession.ShareWorkspace( contactSelected.Contact, workspaceSelected.UserWorkspace, out error );
                }
                else
                {
                    // A successful unshare returns true, which gives isSharedWith false; a failed
                    // one leaves it true.
                    isSharedWith = !Program.UserSession.UnshareWorkspace( contactSelected.Contact, workspaceSelected.UserWorkspace, out error );
                }
            }
            catch ( Exception ex )
            {
                MessageBox.Show( this, @"Failed to change workspace permission: " + ex.Message );
            }

            // If either call throws, isSharedWith stays false and is still stored, so the contact
            // shows as not shared.
            contactSelected.IsSharedWith = isSharedWith;

            dgvContacts.Refresh();

            if ( dgvContacts.SelectedRows.Count == 0 || dgvSharedWorkspaces.SelectedRows.Count == 0 )
            {
                return;
            }

            btnShare.Text = contactSelected.IsSharedWith ? @"Unshare" : @"Share";
        }

        /// <summary>
        /// Draws rows blue for contacts flagged as sharing the selected workspace. The flags are
        /// set by bwWorkspaceContacts_DoWork or btnShare_Click, and a Refresh forces this to run
        /// again.
        /// </summary>
        private void dgvContacts_CellFormatting( object sender, DataGridViewCellFormattingEventArgs e )
        {
            var dataItem = dgvContacts.Rows[ e.RowIndex ].DataBoundItem as ContactDataItem;
            if ( dataItem == null )
            {
                return;
            }

            if ( dataItem.IsSharedWith )
            {
                e.CellStyle.BackColor = Color.Blue;
                e.CellStyle.ForeColor = Color.White;
                e.CellStyle.SelectionBackColor = Color.RoyalBlue;
                e.CellStyle.SelectionForeColor = Color.White;
            }
        }

        private void dgvSharedWorkspaces_SelectionChanged( object sender, EventArgs e )
        {
            // While a fetch is running, any new selection is undone. For example, if row 2 is
            // loading and the user clicks row 5, every row is deselected and row 2 is selected
            // again. The guard flag stops the Selected changes from re-entering this branch.
            if ( bwWorkspaceContacts.IsBusy && !_selectionChanging )
            {
                _selectionChanging = true;
                foreach ( DataGridViewRow row in dgvSharedWorkspaces.Rows )
                {
                    row.Selected = false;
                }
                if ( dgvSharedWorkspaces.Rows.Count > _selectedRow )
                {
                    dgvSharedWorkspaces.Rows[ _selectedRow ].Selected = true;
                }
                _selectionChanging = false;

                return;
            }

            // Reached when the reselect loop above raises this event again.
            if ( bwWorkspaceContacts.IsBusy )
            {
                return;
            }

            // With nothing selected, _selectedRow keeps its old value and the worker still starts;
            // its DoWork then returns without changes.
            if ( dgvSharedWorkspaces.SelectedRows.Count > 0 )
            {
                _selectedRow = dgvSharedWorkspaces.SelectedRows[ 0 ].Index;
            }

            bwWorkspaceContacts.RunWorkerAsync();

            pbContacts.Visible = true;
            dgvContacts.Visible = false;
        }

        /// <summary>
        /// Each tab starts only the downloads whose arrays are still null and whose workers are
        /// idle. The share tab needs both the user's workspaces and the contacts.
        /// </summary>
        private void tabControl_Selecting( object sender, TabControlCancelEventArgs e )
        {
            if ( e.TabPage == tpMyWorkspaces )
            {
                if ( _myWorkspaceArray != null )
                {
                    return;
                }
                if ( !bwMyWorkspaces.IsBusy )
                {
                    bwMyWorkspaces.RunWorkerAsync();
                }
            }
            else if ( e.TabPage == tpContactWorkspaces )
            {
                if ( _contactWorkspaceArray != null )
                {
                    return;
                }
                if ( !bwContactWorkspaces.IsBusy )
                {
                    bwContactWorkspaces.RunWorkerAsync();
                }
            }
            else if ( e.TabPage == tpShareWorkspaces )
            {
                if ( _myWorkspaceArray == null && !bwMyWorkspaces.IsBusy )
                {
                    bwMyWorkspaces.RunWorkerAsync();
                }
                if ( _contactArray == null && !bwContacts.IsBusy )
                {
                    bwContacts.RunWorkerAsync();
                }
            }
            else
            {
                // Only the three pages above are added to tabControl, so any other page is
                // unexpected.
                throw new BadImageFormatException();
            }
        }

        private void btnRefresh_Click( object sender, EventArgs e )
        {
            // Unbinding and clearing first keeps old rows from showing while the reload runs. The
            // arrays are not cleared, so tab switches during the reload start no second fetch.
            dgvContacts.DataSource = null;
            dgvSharedWorkspaces.DataSource = null;
            lvContactWorkspaces.Items.Clear();
            lvMyWorkspaces.Items.Clear();

            RefreshAllData();
        }

        /// <summary>
        /// Runs on the UI thread after DoWork ends. e.Error is not checked, because the download
        /// methods catch their own exceptions.
        /// </summary>
        private void bwMyWorkspaces_RunWorkerCompleted( object sender, RunWorkerCompletedEventArgs e )
        {
            pbMyWorkspaces.Visible = false;
            lvMyWorkspaces.UseWaitCursor = false;

            pbMyWorkspacesShared.Visible = false;
            dgvSharedWorkspaces.UseWaitCursor = false;

            PopulateMyWorkspaceList();
        }

        private void bwContactWorkspaces_RunWorkerCompleted( object sender, RunWorkerCompletedEventArgs e )
        {
            pbContactWorkspaces.Visible = false;
            lvContactWorkspaces.UseWaitCursor = false;

            PopulateContactWorkspaceList();
        }

        private void bwContacts_RunWorkerCompleted( object sender, RunWorkerCompletedEventArgs e )
        {
            pbContacts.Visible = false;
            dgvContacts.UseWaitCursor = false;

            PopulateContactList();
        }

        /// <summary>
        /// Shows the contacts grid again and repaints it so CellFormatting applies the new
        /// IsSharedWith flags. It then sets the button text from the selected contact.
        /// </summary>
        private void bwWorkspaceContacts_RunWorkerCompleted( object sender, RunWorkerCompletedEventArgs e )
        {
            pbContacts.Visible = false;
            dgvContacts.Visible = true;
            dgvContacts.Refresh();

            if ( dgvContacts.SelectedRows.Count <= 0 )
            {
                return;
            }

            var selectedContact = dgvContacts.SelectedRows[ 0 ].DataBoundItem as ContactDataItem;
            if ( selectedContact.IsSharedWith )
            {
                btnShare.Text = @"Unshare";
            }
            else
            {
                btnShare.Text = @"Share";
            }
        }

        private void bwMyWorkspaces_DoWork( object sender, DoWorkEventArgs e )
        {
            // Runs on a worker thread, so the progress bar and wait-cursor changes are handed to
            // ControlHelper.Post instead of being made here.
            ControlHelper.Post( this, () =>
            {
                pbMyWorkspaces.Visible = true;
                lvMyWorkspaces.UseWaitCursor = true;

                pbMyWorkspacesShared.Visible = true;
                dgvSharedWorkspaces.UseWaitCursor = true;
            } );

            DownloadMyWorkspaceData();
        }

        private void bwContactWorkspaces_DoWork( object sender, DoWorkEventArgs e )
        {
            ControlHelper.Post( this, () =>
            {
                pbContactWorkspaces.Visible = true;
                lvContactWorkspaces.UseWaitCursor = true;
            } );
            
            DownloadContactWorkspaceData();
        }

        private void bwContacts_DoWork( object sender, DoWorkEventArgs e )
        {
            ControlHelper.Post( this, () =>
            {
                pbContacts.Visible = true;
                dgvContacts.UseWaitCursor = true;
            } );

            DownloadContactData();
        }

        /// <summary>
        /// Fetches the contacts who share the selected workspace and marks each item in
        /// _contactList by userID. For example, shared userIDs {7} with contacts 7 and 9 gives 7
        /// true and 9 false. On an exception, every flag is left unchanged.
        /// </summary>
        private void bwWorkspaceContacts_DoWork( object sender, DoWorkEventArgs e )
        {
            if ( dgvSharedWorkspaces.SelectedRows.Count == 0 )
            {
                return;
            }

            string error;
            Contact[] sharedContactList;
            var selectedWorkspace = dgvSharedWorkspaces.SelectedRows[ 0 ].DataBoundItem as UserWorkspaceDataItem;
            try
            {
                sharedContactList = Program.UserSession.GetContactsFromSharedWorkspace( selectedWorkspace.UserWorkspace, out error );
            }
            catch ( Exception ex )
            {
                MessageBox.Show( this, @"Failed to retrieve shared contact list: " + ex.Message );
                return;
            }

            if ( _contactList == null )
            {
                return;
            }
            
            // Iterates over a copy, so replacing _contactList meanwhile does not break the loop.
            foreach ( var contactDataItem in _contactList.ToList() )
            {
                contactDataItem.IsSharedWith = sharedContactList.Any( x => x.userID == contactDataItem.Contact.userID );
            }
        }

        /// <summary>
        /// Keeps the button text in line with the selected contact's flag, but only while a
        /// workspace is also selected.
        /// </summary>
        private void dgvContacts_SelectionChanged( object sender, EventArgs e )
        {
            if ( dgvContacts.SelectedRows.Count == 0 || dgvSharedWorkspaces.SelectedRows.Count == 0 )
            {
                return;
            }

            var selectedContact = dgvContacts.SelectedRows[ 0 ].DataBoundItem as ContactDataItem;
            btnShare.Text = selectedContact.IsSharedWith ? @"Unshare" : @"Share";
        }
    }
}
