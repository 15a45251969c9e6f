/*
 * The main window: a panel of buttons that opens the program's other windows, loads and saves
 * workspaces as plain or gzip files or as remote revisions through the user session, and keeps an
 * audit trail form docked to its right edge. The audit trail form is created on its own thread
 * with its own message loop, except under Mono, where it is created on this thread once the handle
 * exists. Because of that split, every touch of it goes through ControlHelper.Post, and
 * visibility, position and z-order changes pass back and forth between the two loops. Workspace
 * files are read off the UI thread and then loaded on this form's thread. Adapter launch events
 * disable workspace opening and the adapter settings button. Closing asks about working orders and
 * then ends the audit trail's loop.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using log4net;
using BRINENOR.GK3.Properties;
using BRINENOR.CALRAREN;
using static BRINENOR.CALRAREN.Core;
using BRINENOR.CALRAREN.Enumeration;
using Color = System.Drawing.Color;
using IStrategyForm = BRINENOR.GK3.Forms.IStrategyForm;

namespace BRINENOR.GK3.Forms
{
    [SuppressUnmanagedCodeSecurity]
    internal class MainForm : Form
    {
        #region module level fields
        /// <summary>
        /// The form height as laid out by InitializeComponent, captured once in the constructor.
        /// </summary>
        private readonly int _defaultHeight;
        /// <summary>
        /// Cached bitmaps for the always-on-top checkbox, loaded on first use by the AlwaysOnTop
        /// and AlwaysOnBottom properties.
        /// </summary>
        private Bitmap _alwaysOnTop;
        private Bitmap _alwaysOnBottom;
        /// <summary>
        /// Thread that runs RunAuditTrail; the constructor starts it only when not running under
        /// Mono.
        /// </summary>
        private System.Threading.Thread _auditTrailThread;
        /// <summary>
        /// Null until RunAuditTrail creates it, so callers check for null, or wait for it as
        /// MainForm_FormClosing does.
        /// </summary>
        private AuditTrailForm _auditTrailForm;
        /// <summary>
        /// Selects whether the min/max button minimizes all windows or restores them next.
        /// </summary>
        private bool _windowsMinimized;
        /// <summary>
        /// Created lazily and then reused; its WorkspaceSource decides whether Save writes a file
        /// or commits a remote revision.
        /// </summary>
        private WorkspaceCentralForm _workspaceCentralForm;
        /// <summary>
        /// Set when the main form is minimized while the audit trail was shown, so the next
        /// location update shows the trail again.
        /// </summary>
        private bool _showAuditOnRestore;
        /// <summary>
        /// Last seen window state, compared in MainForm_ClientSizeChanged so that only a real state
        /// change re-stacks the audit trail.
        /// </summary>
        private FormWindowState _lastWindowState;
        /// <summary>
        /// ID of the remote workspace that was last opened or saved; a Save with a Remote source
        /// commits to this ID.
        /// </summary>
        private int _currentRemoteWorkspaceID;
        /// <summary>
        /// Holds at most one open form per type; each entry is removed when its form closes.
        /// </summary>
        private readonly Dictionary<Type, Form> _singletonForms = new Dictionary<Type, Form>();
        /// <summary>
        /// FromArgb(0x646464) gives red, green and blue of 0x64 (100) with alpha 0, so the outer
        /// call sets alpha to 255 to make the color opaque.
        /// </summary>
        private readonly Color _alternateResponsiveColor = Color.FromArgb(255, Color.FromArgb(0x646464));
        private static readonly BRINENOR.CALRAREN.ILog _logger = Log.ByType(typeof(MainForm));
        /// <summary>
        /// Message id handled in WndProc to reposition the audit trail when desktop composition
        /// changes.
        /// </summary>
        private const int WM_DWMCOMPOSITIONCHANGED = 0x031E;
        /// <summary>
        /// True when the Mono runtime type can be found; it picks which thread owns the audit trail
        /// form and how it is closed.
        /// </summary>
        private static readonly bool s_isMono = Type.GetType("Mono.Runtime") != null;
        #endregion

        /// <summary>
        /// Builds the controls, prepares the audit trail thread, and sets the initial state of the
        /// buttons and dialogs.
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            HandleCreated += MainForm_HandleCreated;

            _defaultHeight = Height;
            // Stays disabled until RunAuditTrail has created the form that the button toggles.
            btnAuditTrail.Enabled = false;
            _auditTrailThread = new System.Threading.Thread(RunAuditTrail)
            {
                Name = "Audit Trail",
                Priority = ThreadPriority.BelowNormal,
                IsBackground = true
            };
            // Under Mono a second thread that pumps WinForms messages breaks the X11 driver, so
            // there the audit trail lives on this thread, made once this form has a handle.
            if (!s_isMono) _auditTrailThread.Start();
            else Application.AddMessageFilter(new UpDownKeyMessageFilter());
            // Syncs the checkbox with the form's TopMost; its CheckedChanged handler runs only if
            // this changes the value.
            chkAlwaysOnTop.Checked = TopMost;
            saveWorkspaceDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            _lastWindowState = WindowState;
            // Set true here; later it only becomes false, when an adapter launch attempt starts.
            AllowOpenWorkspace = true;
        }

        /// <summary>
        /// Runs on its own thread with its own message loop, so the audit trail form and its handle
        /// belong to this thread. Every later touch of _auditTrailForm from the main form goes
        /// through ControlHelper.Post to reach that loop. Under Mono it runs on the main form's
        /// thread once the main form has a handle, and its loop is the main form's.
        /// </summary>
        private void RunAuditTrail()
        {
            // The handlers are attached on the thread that owns the form, so they run on that
            // form's loop.
            _auditTrailForm = new AuditTrailForm(this);
            _auditTrailForm.VisibleChanged += AuditTrailForm_VisibleChanged;
            _auditTrailForm.FormClosing += AuditTrailForm_FormClosing;
            _auditTrailForm.NCActivated += AuditTrailForm_NCActivated;
            // The form now exists, so the button that was disabled in the constructor can be used.
            // This has to be posted back, because the button belongs to the main form's thread,
            // and it is tried until this form has a handle to post to.
            while (!ControlHelper.Post(this, () =>
            {
                btnAuditTrail.Enabled = true;
                Focus();
                Activate();
            }) && !IsDisposed)
                Thread.Sleep(5);
            // Under Mono the main form's loop serves this form, so a second loop is not started.
            if (s_isMono) return;
            // Application.Run() keeps this thread pumping messages until Application.ExitThread is
            // posted to it at close; the idle handler detaches itself, so it runs only on the
            // first idle.
            ApplicationContext context = new ApplicationContext();
            EventHandler idle = null;
            idle = (sender, e) =>
            {
                context.MainForm = _auditTrailForm;
                Application.Idle -= idle;
            };
            Application.Idle += idle;
            Application.Run();
        }

        /// <summary>
        /// Raised on the audit trail's thread; posting to the same loop defers the check, and the
        /// native visibility is then sent back to the main thread to update the button.
        /// </summary>
        private void AuditTrailForm_VisibleChanged(object sender, EventArgs e)
        {
            ControlHelper.Post(_auditTrailForm, () =>
            {
                bool visible = NativeMethods.IsWindowVisible(_auditTrailForm.Handle);
                if (visible) DoUpdateAuditTrailLocation();
                ControlHelper.Post(this, () => UpdateAuditTrailButton(visible));
            });
        }

        /// <summary>
        /// A user close only hides the trail; other close reasons go through, and
        /// MainForm_FormClosing unhooks this handler before ending the trail.
        /// </summary>
        private void AuditTrailForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                _auditTrailForm.Hide();
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Does nothing when the main form is already first in the z-order list. Otherwise it flips
        /// TopMost twice on the main form and then on the audit trail, each on its own thread,
        /// which leaves the value unchanged but re-stacks each window.
        /// </summary>
        private void AuditTrailForm_NCActivated(object sender, EventArgs e)
        {
            if (Program.WindowManager.ZOrderList.FirstOrDefault() == this)
                return;
            ControlHelper.Post(this, () =>
            {
                // Workaround for bug caused by WS_EX_NOACTIVATE window style flag
                TopMost = !TopMost; TopMost = !TopMost;
                ControlHelper.Post(_auditTrailForm, () =>
                {
                    _auditTrailForm.TopMost = !_auditTrailForm.TopMost;
                    _auditTrailForm.TopMost = !_auditTrailForm.TopMost;
                });
            });
        }

        /// <summary>
        /// Backed by the save dialog's file name; MainForm_Load opens this file when it is set
        /// before the form loads, and an empty value means no workspace.
        /// </summary>
        public string Workspace
        {
            get { return saveWorkspaceDialog.FileName; }
            set { saveWorkspaceDialog.FileName = value; }
        }

        #region Main Form Events/Setup

        /// <summary>
        /// Under Mono the audit trail is created here, because posting to this form needs its
        /// handle; the adapter events hooked here are unhooked in MainForm_FormClosed.
        /// </summary>
        private void MainForm_HandleCreated(object sender, EventArgs e)
        {
            if (DesignMode) return;
            if (s_isMono && _auditTrailForm == null) RunAuditTrail();
            Core.AdapterManager.LaunchAttemptStarted += AdapterManager_LaunchAttemptStarted;
            Core.AdapterManager.LaunchAttemptComplete += AdapterManager_LaunchAttemptComplete;
            Core.AdapterManager.InstrumentsDoneLoading += AdapterManager_InstrumentsDoneLoading;
        }

        /// <summary>
        /// Opens a preset workspace through the same path as the open dialog; null sender and
        /// arguments are passed because that handler uses neither.
        /// </summary>
        private void MainForm_Load(object sender, EventArgs e)
        {
            string fileName = Workspace;
            if (!string.IsNullOrEmpty(fileName))
            {
                openWorkspaceDialog.FileName = fileName;
                openWorkspaceDialog_FileOk(null, null);
            }
        }

        /// <summary>
        /// Other code can watch AllowOpenWorkspaceChanged; after the constructor this class only
        /// ever sets the value to false.
        /// </summary>
        public bool AllowOpenWorkspace { get; private set; }

        public event EventHandler AllowOpenWorkspaceChanged;
        private void OnAllowOpenWorkspaceChanged(EventArgs e)
        {
            EventHandler handler = AllowOpenWorkspaceChanged;
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// Takes a list copy of the instruments on the UI thread. Any index instrument without an
        /// underlying opens the instrument manager and skips the strategy UI refresh.
        /// </summary>
        private void AdapterManager_InstrumentsDoneLoading(Object sender, EventArgs e)
        {
            ControlHelper.Post(this, () =>
            {
                var greekInsts = Program.Instruments.Consume(iList => iList.OfType<IInstrumentGreek>().ToList());
                foreach (IInstrumentGreek inst in greekInsts)
                {
                    if (inst.Type == InstrumentType.Index && inst.Underlying == null)
                    {
                        InstrumentManagerForm.Open();
                        return;
                    }
                }
                Program.StrategyManager.UpdateAllStrategyUI();
            });
        }

        /// <summary>
        /// Detaches from the adapter manager's events so it no longer calls into a closed form.
        /// </summary>
        private void MainForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            Core.AdapterManager.LaunchAttemptStarted -= AdapterManager_LaunchAttemptStarted;
            Core.AdapterManager.LaunchAttemptComplete -= AdapterManager_LaunchAttemptComplete;
            Core.AdapterManager.InstrumentsDoneLoading -= AdapterManager_InstrumentsDoneLoading;
        }


        /// <summary>
        /// While a launch attempt runs, workspace opening and adapter settings are disabled;
        /// completion re-enables only the settings button.
        /// </summary>
        private void AdapterManager_LaunchAttemptStarted(object sender, EventArgs<AdapterInfo> e)
        {
            SynchroneInvokeHelper.PostOrExecute(this, () =>
            {
                AllowOpenWorkspace = false;
                OnAllowOpenWorkspaceChanged(EventArgs.Empty);
                btnAdapterSettings.Enabled = false;
            });
        }
        private void AdapterManager_LaunchAttemptComplete(object sender, EventArgs<AdapterInfo> e) {
            SynchroneInvokeHelper.SendOrExecute(this, () => btnAdapterSettings.Enabled = true);
        }

        #endregion

        #region Button Functionality

        // One event handler shared by all buttons.
        // This method will show or hide a label just above the form telling the user what this particular
        // form is supposed to do.
        private void btn_MouseEnter(object sender, EventArgs e)
        {
            // Each button's Tag holds its hover text, set in InitializeComponent, so every button
            // wired to this handler needs a non-null Tag.
            lblButtonText.Text = ((Control)sender).Tag.ToString();
            lblButtonText.Visible = true;
            ((Control)sender).BackColor = Color.DarkOrange;
        }

        private void btn_MouseLeave(object sender, EventArgs e)
        {
            // Black matches the BackColor that the designer gives these buttons.
            lblButtonText.Visible = false;
            ((Control)sender).BackColor = Color.Black;
        }
        #endregion

        #region Other Forms
        //Decided to make this as some forms may want to manipulate the Audit Trail Form.
        private void ShowAuditTrail()
        {
            // ReSharper disable once UnusedVariable
            var bounds = Bounds;
            // The button stays disabled until UpdateAuditTrailButton runs after the change; if the
            // post cannot be delivered, it is re-enabled at once.
            btnAuditTrail.Enabled = false;
            if (!ControlHelper.Post(_auditTrailForm, () => SetAuditTrailVisibility(true)))
            {
                btnAuditTrail.Enabled = true;
            }
        }

        /// <summary>
        /// Visible is read inside the posted action, on the thread that owns the audit trail form.
        /// </summary>
        private void ToggleAuditTrail()
        {
            // ReSharper disable once UnusedVariable
            var bounds = Bounds;
            // Disabled for the same reason as in ShowAuditTrail, which stops a second toggle from
            // being queued before the first completes.
            btnAuditTrail.Enabled = false;
            if (!ControlHelper.Post(_auditTrailForm, () => SetAuditTrailVisibility(!_auditTrailForm.Visible)))
            {
                btnAuditTrail.Enabled = true;
            }
        }

        /// <summary>
        /// Runs on the audit trail's thread. When the form is already in the requested state no
        /// VisibleChanged follows, so the button is re-enabled directly.
        /// </summary>
        private void SetAuditTrailVisibility(bool visible)
        {
            if (_auditTrailForm.Visible == visible)
            {
                ControlHelper.Post(this, () => UpdateAuditTrailButton(visible));
                return;
            }
            // The trail is positioned before it is shown so it appears at the main form's edge
            // rather than at its previous spot.
            if (visible) DoUpdateAuditTrailLocation();
            _auditTrailForm.Visible = visible;
            if (visible)
            {
                _auditTrailForm.TopMost = chkAlwaysOnTop.Checked;
                _auditTrailForm.Activate();
                // Activating the trail takes focus away from the main form, so activation is
                // posted back to it afterwards.
                ControlHelper.Post(this, Activate);
            }
        }

        private void UpdateAuditTrailButton(bool isVisible)
        {
            // ◄ means the trail is shown and a click hides it; ► means it is hidden.
            btnAuditTrail.Text = isVisible ? "◄" : "►";
            btnAuditTrail.Enabled = true;
        }

        private void btnAuditTrail_Click(object sender, EventArgs e)
        {
            ToggleAuditTrail();
        }

        #region variant add ons

        /// <summary>
        /// The audit trail button uses a white background, so its leave handler restores white
        /// rather than the black that btn_MouseLeave uses.
        /// </summary>
        private void btnAuditTrail_MouseEnter(object sender, EventArgs e)
        {
            lblButtonText.Text = btnAuditTrail.Tag.ToString();
            lblButtonText.Visible = true;
            btnAuditTrail.BackColor = Color.DarkOrange;
        }

        private void btnAuditTrail_MouseLeave(object sender, EventArgs e)
        {
            btnAuditTrail.BackColor = Color.White;
            lblButtonText.Visible = false;
        }

        private void btnStrategyBuilder_Click(object sender, EventArgs e)
        {
            // The menu opens just under the button's lower-left corner.
            strategyContextMenu.Show(btnStrategyBuilder, new Point(0, btnStrategyBuilder.Height), ToolStripDropDownDirection.BelowRight);
        }

        /// <summary>
        /// A Yes or OK result keeps the strategy: DisposeStrategy is cleared and the strategy is
        /// added to the manager. Any other result adds nothing. The handler then detaches itself.
        /// </summary>
        private void strat_FormClosing(object sender, FormClosingEventArgs e)
        {
            IStrategyForm strategyForm = (IStrategyForm)sender;
            switch (strategyForm.DialogResult)
            {
                case DialogResult.Yes:
                case DialogResult.OK:
                    strategyForm.DisposeStrategy = false;
                    Program.StrategyManager.Add(strategyForm.Strategy);
                    break;
            }
            strategyForm.FormClosing -= strat_FormClosing;
        }


        private void btnMarketWindow_Click(object sender, EventArgs e)
        {
            new InstrumentListForm().Show();
        }

        private void btnFormulaAudit_Click(object sender, EventArgs e)
        {
            new FormulaAuditForm().Show();
        }

        private void btnAdapterSettings_Click(object sender, EventArgs e)
        {
            ShowSingleton<AdapterConfiguratorForm>();
        }

        private Bitmap AlwaysOnTop
        {
            // Loaded from resources on first use and cached in the backing field.
            get { return _alwaysOnTop ?? (_alwaysOnTop = Resources.AlwaysOnTop); }
        }

        private Bitmap AlwaysOnBottom
        {
            get { return _alwaysOnBottom ?? (_alwaysOnBottom = Resources.AlwaysOnBottom); }
        }

        /// <summary>
        /// Applies the setting to both forms. The audit trail's TopMost is set on its own thread,
        /// then the main form is activated again. The null check covers changes made before
        /// RunAuditTrail has created the trail.
        /// </summary>
        private void chkAlwaysOnTop_CheckedChanged(object sender, EventArgs e)   // chkAlwaysOnTop is the main part of this scheme, Always on Top checkbox
        {
            bool topMost = chkAlwaysOnTop.Checked;
            TopMost = topMost;
            if (_auditTrailForm != null)
            {
                ControlHelper.Post(_auditTrailForm, () =>
                {
                    _auditTrailForm.TopMost = topMost;
                    ControlHelper.Post(this, Activate);
                });
            }
            chkAlwaysOnTop.Image = topMost ? AlwaysOnTop : AlwaysOnBottom;
        }

        private void btnStrategyWindow_Click(object sender, EventArgs e)
        {
            new StrategyListForm().Show();
        }

        private void btnOrderBook_Click(object sender, EventArgs e)
        {
            new OrderListForm().Show();
        }

        /// <summary>
        /// Opens up the about form
        /// </summary>
        private void btnAbout_Click(object sender, EventArgs e)
        {
            ShowSingleton<AboutForm>();
        }

        /// <summary>
        /// Opens up the InstrumentExplorerForm
        /// </summary>
        private void btnInstrumentExplorer_Click(object sender, EventArgs e)
        {
            ShowSingleton<InstrumentExplorer.InstrumentExplorerForm>();
        }

        /// <summary>
        /// When given a specific Form Type, will open up that form.
        /// This is a generic method found here: http://stackoverflow.com/questions/246665/just-how-to-make-a-generic-singleton-class-part-4
        /// Although not required for this method I still decided to make it generic in case this would be required, as it would be best for me to
        /// keep all Singletons in this list, rather than risk going out and doing ShowSingleton elsewhere. (Which may result in more than one
        /// instance if someone isn't careful.)
        /// </summary>
        /// <typeparam name="T">Type of form that you want to open</typeparam>
        private void ShowSingleton<T>(bool activateIfAlreadyOpened = true) where T : Form, new()
        {
            Form form;
            // Keyed by the form type. An open form is only activated. A new form is shown before
            // it is registered, so a constructor that throws leaves nothing stored, and removal on
            // FormClosed lets the next call create a fresh form.
            if (_singletonForms.TryGetValue(typeof(T), out form))
            {
                if (activateIfAlreadyOpened)
                    form.Activate();
            }
            else
            {
                form = new T();
                form.Show();
                _singletonForms.Add(typeof(T), form);
                form.FormClosed += delegate { _singletonForms.Remove(typeof(T)); };
            }
        }

        private void btnOpenWorkspace_Click(object sender, EventArgs e)
        {
            // The central form is a modal dialog; its Result after ShowDialog selects between the
            // local file dialog and a remote revision.
            if (_workspaceCentralForm == null) _workspaceCentralForm = new WorkspaceCentralForm(this);
            _workspaceCentralForm.ShowDialog(this);
            switch (_workspaceCentralForm.Result)
            {
                case WorkspaceCentralDialogResult.Local:
                    // The local load itself happens in openWorkspaceDialog_FileOk.
                    openWorkspaceDialog.ShowDialog(this);
                    break;
                case WorkspaceCentralDialogResult.Open:
                    string msg;
                    string revisionData;
                    try
                    {
                        // A null result means failure, with the reason in msg; an exception is
                        // turned into the same null-and-message case.
                        revisionData = Program.UserSession.GetWorkspaceRevisionData(
                            _workspaceCentralForm.WorkspaceID,
                            _workspaceCentralForm.Workspace.headRevisionID, out msg);
                    }
                    catch (Exception exception)
                    {
                        msg = exception.Message;
                        revisionData = null;
                    }
                    if (revisionData == null)
                    {
                        MessageBox.Show(this, "Could not load workspace: " + msg);
                        return;
                    }
                    // The revision data comes back as a string read as UTF-8, and it is turned back
                    // into the UTF-8 bytes that the serializer wrote.
                    Stream stream = new MemoryStream(Encoding.UTF8.GetBytes(revisionData));
                    // The head revision is deserialized with the same serializer settings used for
                    // files.
                    DataContractSerializer serializer = CreateDataContractSerializer;
                    try
                    {
                        WorkspaceData workspace = (WorkspaceData)serializer.ReadObject(stream);
                        // BeginInvoke queues showing the audit trail to run after this handler
                        // returns.
                        BeginInvoke(new Action(ShowAuditTrail));
                        _logger.InfoFormat("Loading remote workspace: {0}",
                            _workspaceCentralForm.Workspace.name);
                        workspace.Load(); // has to be called from MainForm's STAThread because of DDE
                    }
                    catch (Exception exception)
                    {
                        // Failures are only logged; the code after the try still enables Save,
                        // stores the ID and sets the title.
                        _logger.Error("Failed to load workspace");
                        _logger.Debug("Failed to load workspace; encountered unhandled exception", exception);
                    }
                    finally
                    {
                        stream.Dispose();
                    }
                    btnSaveWorkspace.Enabled = true;
                    // Kept so that a later Save with a Remote source commits a new revision to
                    // this workspace.
                    _currentRemoteWorkspaceID = _workspaceCentralForm.WorkspaceID;
                    Text = @"GK3 - " + _workspaceCentralForm.Workspace.name;
                    break;
            }
        }

        private void openWorkspaceDialog_FileOk(object sender, CancelEventArgs e)
        {
            btnOpenWorkspace.Enabled = false;
            // The file is read on a pool thread, which keeps the UI responsive, and the workspace
            // is loaded on this form's thread. Open stays disabled so loads cannot overlap, and it
            // is re-enabled on both the failure and the success path.
            Task.Factory.StartNew(() =>
            {
                Stream fileStream;
                try
                {
                    // The dialog's stream is opened on the pool thread; on failure, Open is
                    // re-enabled through a post and the task ends.
                    fileStream = openWorkspaceDialog.OpenFile();
                    saveWorkspaceDialog.FileName = openWorkspaceDialog.FileName;
                }
                catch (SystemException exception)
                {
                    _logger.Error("Problem encountered while attempting to open workspace", exception);
                    ControlHelper.Post(this, () => btnOpenWorkspace.Enabled = true);
                    return;
                }
                DataContractSerializer serializer = CreateDataContractSerializer;
                using (fileStream)
                {
                    // A gzip stream starts with the bytes 31 and 139 (0x1F 0x8B). If the first
                    // byte differs, the second is not read, and the stream is rewound in either
                    // case.
                    bool gzipFile = fileStream.ReadByte() == 31 && fileStream.ReadByte() == 139;
                    fileStream.Seek(0, SeekOrigin.Begin);
                    // leaveOpen is true, so disposing the GZipStream leaves the file stream to the
                    // using block.
                    Stream readStream = gzipFile ? new GZipStream(fileStream, CompressionMode.Decompress, true) : fileStream;
                    // Save becomes available as soon as the file is open, before deserialization
                    // is known to succeed.
                    ControlHelper.Post(this, () => btnSaveWorkspace.Enabled = true);
                    try
                    {
                        WorkspaceData newWorkspace = (WorkspaceData)serializer.ReadObject(readStream);
                        BeginInvoke(new Action(ShowAuditTrail));
                        _logger.InfoFormat("Loading local workspace: {0}", openWorkspaceDialog.FileName);
                        // Invoke blocks this pool thread until Load has run on the form's thread.
                        Invoke(new Action(newWorkspace.Load));
                    }
                    catch (Exception exception)
                    {
                        _logger.Error("Failed to load workspace");
                        _logger.Debug("Failed to load workspace; encountered unhandled exception", exception);
                    }
                    finally
                    {
                        readStream.Dispose();
                    }
                    BeginInvoke(new Action(() => btnOpenWorkspace.Enabled = true));
                }
            });
            // Runs on the UI thread right after the task starts; for example, "C:\ws\a.gkw" gives
            // the title "GK3 - a.gkw (C:\ws)".
            string path = openWorkspaceDialog.FileName;
            Text = string.Format("GK3 - {0} ({1})", Path.GetFileName(path), Path.GetDirectoryName(path));
        }

        /// <summary>
        /// Cancel does nothing. Local shows the save dialog, whose FileOk writes the file. Remote
        /// goes to DoRemoteWorkspace. Both record the source on the central form, which is created
        /// here if needed.
        /// </summary>
        private void btnSaveWorkspaceAs_Click(object sender, EventArgs e)
        {
            var dlg = new SaveWorkSpaceDialogForm();
            dlg.ShowDialog(this);
            var saveMode = dlg.Mode;
            switch (saveMode)
            {
                case WorkspaceSaveMode.Cancel:
                    break;
                case WorkspaceSaveMode.Local:
                case WorkspaceSaveMode.Remote:
                    if (_workspaceCentralForm == null)
                    {
                        _workspaceCentralForm = new WorkspaceCentralForm(this);
                    }
                    switch (dlg.Mode)
                    {
                        case WorkspaceSaveMode.Cancel:
                            // Do nothing
                            break;
                        case WorkspaceSaveMode.Local:
                            _workspaceCentralForm.WorkspaceSource = WorkspaceSource.Local;
                            saveWorkspaceDialog.ShowDialog(this);
                            break;
                        case WorkspaceSaveMode.Remote:
                            _workspaceCentralForm.WorkspaceSource = WorkspaceSource.Remote;
                            DoRemoteWorkspace();
                            break;
                    }
                    break;
            }
        }

        /// <summary>
        /// Asks for a name and comment, serializes a new WorkspaceData into memory, and commits it
        /// with the assembly version. A thrown exception or a non-null msg counts as failure and
        /// stops before any state changes.
        /// </summary>
        private void DoRemoteWorkspace()
        {
            SaveRemoteWorkspaceForm saveRemoteWorkspaceForm = new SaveRemoteWorkspaceForm();
            saveRemoteWorkspaceForm.ShowDialog(this);
            if (saveRemoteWorkspaceForm.DialogResult != DialogResult.OK) return;
            _logger.InfoFormat("Attempting to save remote workspace...");
            WorkspaceData workspace = new WorkspaceData();
            DataContractSerializer serializer = CreateDataContractSerializer;
            MemoryStream stream = new MemoryStream();
            serializer.WriteObject(stream, workspace);
            string wsVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            string msg = null;
            try
            {
                Program.UserSession.CommitWorkspaceRevision(saveRemoteWorkspaceForm.WorkspaceName, saveRemoteWorkspaceForm.Comment, wsVersion, stream, out msg);
            }
            catch (Exception exception)
            {
                msg = exception.Message;
            }
            if (msg != null)
            {
                MessageBox.Show(this, "Could not save workspace: " + msg);
                return;
            }
            // The Workspace Listing now needs to be updated.
            JALVANEX.UserSession.UserWorkspace[] workspaceList;
            // The list is refreshed so the central form shows the new workspace; a null list is
            // treated as failure, with msg as the reason.
            try
            {
                workspaceList = Program.UserSession.GetWorkspaceList(out msg);
                if (workspaceList == null) throw new Exception(msg);
                _workspaceCentralForm.UpdateWorkspaceList(workspaceList);
            }
            catch (Exception exception)
            {
                MessageBox.Show(this, exception.Message);
                return;
            }
            btnSaveWorkspace.Enabled = true;
            // The ID used by later saves is taken from the refreshed list by matching the name
            // just saved.
            _currentRemoteWorkspaceID = workspaceList.FirstOrDefault(x => x.name == saveRemoteWorkspaceForm.WorkspaceName).workspaceID;
            _logger.InfoFormat("Saved remote workspace.");
            Text = string.Format("GK3 - {0}", saveRemoteWorkspaceForm.WorkspaceName);
        }

        /// <summary>
        /// The extension picks the format: .gkw and .xml are plain, .gkwx is gzip. Any other
        /// extension falls back to the dialog's 1-based filter index, where 1 is the compressed
        /// entry, so "ws.bak" saved with the first filter is gzipped.
        /// </summary>
        private void saveWorkspaceDialog_FileOk(object sender, CancelEventArgs e)
        {
            btnSaveWorkspace.Enabled = true;
            string fileName = saveWorkspaceDialog.FileName;
            bool gzipFile;
            string extension = Path.GetExtension(fileName);
            switch (extension)
            {
                case ".gkw":
                case ".xml":
                    gzipFile = false;
                    break;
                case ".gkwx":
                    gzipFile = true;
                    break;
                default:
                    gzipFile = saveWorkspaceDialog.FilterIndex == 1;
                    break;
            }

            _logger.DebugFormat("Saving workspace to {0}", fileName);
            WorkspaceData workspace = new WorkspaceData();
            DataContractSerializer serializer = CreateDataContractSerializer;
            Stream fileStream;
            try
            {
                fileStream = saveWorkspaceDialog.OpenFile();
            }
            catch (SystemException exception)
            {
                _logger.Error("Problem encountered while attempting to save workspace", exception);
                return;
            }
            // The inner GZipStream is disposed first and writes its trailer before the file stream
            // closes, because it was created with leaveOpen true.
            using (fileStream)
            using (Stream writeStream = gzipFile ? new GZipStream(fileStream, CompressionMode.Compress, true) : fileStream)
                serializer.WriteObject(writeStream, workspace);
            _logger.DebugFormat("Saved workspace to {0}", fileName);
            // The source is marked Local so the Save button writes back to this same file.
            _workspaceCentralForm.WorkspaceSource = WorkspaceSource.Local;
            string path = saveWorkspaceDialog.FileName;
            Text = string.Format("GK3 - {0} ({1})", Path.GetFileName(path), Path.GetDirectoryName(path));
        }

        private static DataContractSerializer CreateDataContractSerializer
        {
            // A new serializer per call: the graph size is unlimited, extension data is kept,
            // object references are preserved so shared and cyclic objects round-trip, and
            // GKDataContractResolver resolves types.
            get { return new DataContractSerializer(typeof(WorkspaceData), null, int.MaxValue, false, true, null, new GKDataContractResolver()); }
        }

        #endregion
        #endregion

        #region ContextMenuStrip Events
        private void cmiBookStacker_Click(object sender, EventArgs e)
        {
            // Strategy forms opened from the menu are hooked to strat_FormClosing so an accepted
            // strategy reaches the manager.
            BookStackerForm BookStackerForm = new BookStackerForm();
            BookStackerForm.FormClosing += strat_FormClosing;
            BookStackerForm.Show();
        }

        // THIS IS THE FORMULA BUILDER FORM (NEW)
        private void cmiFormula_Click(object sender, EventArgs e)
        {
            StrategyBuilderForm frmStrategyBuilder = new StrategyBuilderForm();
            frmStrategyBuilder.FormClosing += strat_FormClosing;
            frmStrategyBuilder.Show();
        }

        private void cmiSpreadBanditStrategy_Click(object sender, EventArgs e)
        {
            // This form is shown without the strat_FormClosing hook, so closing it adds nothing to
            // the strategy manager here.
            SpreadStrategyForm frmSpreadStrategy = new SpreadStrategyForm();
            frmSpreadStrategy.Show();
        }

        #region Dynamic Label Polling
        private void chkAlwaysOnTop_MouseEnter(object sender, EventArgs e)
        {
            // The orange border marks the hover; MouseLeave keeps it while the box is checked.
            chkAlwaysOnTop.FlatAppearance.BorderColor = Color.DarkOrange;
            lblButtonText.Text = ((Control)sender).Tag.ToString();
            lblButtonText.Visible = true;
            ((Control)sender).BackColor = Color.DarkOrange;
        }

        private void chkAlwaysOnTop_MouseLeave(object sender, EventArgs e)
        {
            if (chkAlwaysOnTop.Checked == false)
            {
                chkAlwaysOnTop.FlatAppearance.BorderColor = Color.Black;
            }
            lblButtonText.Visible = false;
            // Restores the near-white background that the designer gives the checkbox.
            chkAlwaysOnTop.BackColor = Color.FromArgb(254, 255, 255);
        }
        #endregion
        #endregion ContextMenuStrip Events

        #region Minimize Windows

        /// <summary>
        /// Toggles between minimizing and restoring all windows, then swaps the button's Tag and
        /// image so they show the next action.
        /// </summary>
        private void btnMinMax_Click(object sender, EventArgs e)
        {
            if (!_windowsMinimized)
            {
                Program.WindowManager.MinimizeAllWindows();
                _windowsMinimized = true;
                btnMinimizeRestore.Tag = "Restore Windows";
                btnMinimizeRestore.Image = Resources.MaximizeWindow;
            }
            else
            {
               
                Program.WindowManager.RestoreAllWindows();
                _windowsMinimized = false;
                Activate();
                btnMinimizeRestore.Tag = "Minimize Windows";
                btnMinimizeRestore.Image = Resources.MinimizeWindow;
            }

            // The hover label is refreshed at once because the pointer is still over the button.
            var foo = btnMinimizeRestore.Tag.ToString();
            lblButtonText.Text = foo;
        }

        #endregion

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Working or pending orders whose source is not Transaction trigger a prompt. No is
            // the default button and cancels the close.
            var orders = Program.Orders.Consume(view => view.ToList());
            if (orders.Any(order => order.Source != OrderSource.Transaction && order.Status.IsWorkingOrPending()))
            {
                string msg = string.Format("You have working orders. Are you sure you want to quit the Gatekeeper?");
                string title = Assembly.GetExecutingAssembly().GetName().Name;
                DialogResult result = MessageBox.Show(this, msg, title, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2);
                if (result == DialogResult.No)
                {
                    e.Cancel = true;
                    return;
                }
            }
            while (_auditTrailForm == null) Thread.Sleep(5); // Wait for form to load.
            // Unhooked so the close is no longer turned into a hide. ExitThread then ends the
            // audit trail thread's message loop; under Mono, where the form is this thread's,
            // ExitThread would dispose every form of this thread and post a quit that the
            // launcher's loop can miss, so only the form is closed.
            _auditTrailForm.FormClosing -= AuditTrailForm_FormClosing;
            ControlHelper.Post(_auditTrailForm, s_isMono ? (Action)_auditTrailForm.Close : Application.ExitThread);
        }

        /// <summary>
        /// Each tick flips the Tag between null and true and the panel's color between grey and the
        /// form's background. The blink only moves on while this thread's message loop is running
        /// timer ticks.
        /// </summary>
        private void tmrResponsive_Tick(object sender, EventArgs e)
        {
            pnlResponsive.BackColor = pnlResponsive.Tag != null ? _alternateResponsiveColor : BackColor;
            pnlResponsive.Tag = pnlResponsive.Tag != null ? null : (object)true;
        }

        /// <summary>
        /// With no central form the source counts as Local. An empty file name shows the save
        /// dialog, whose FileOk does the write. An unknown extension is gzipped here, with no
        /// filter index fallback. A Remote source commits to the stored ID with an empty comment,
        /// and a Friend source is refused.
        /// </summary>
        private void btnSaveWorkspace_Click(object sender, EventArgs e)
        {
            WorkspaceData workspace = new WorkspaceData();
            DataContractSerializer serializer = CreateDataContractSerializer;
            switch (_workspaceCentralForm?.WorkspaceSource ?? WorkspaceSource.Local) // a workspace opened at start came from a file
            {
                case WorkspaceSource.Local:
                    string fileName = saveWorkspaceDialog.FileName;
                    if (fileName == string.Empty)
                    {
                        saveWorkspaceDialog.ShowDialog(this);
                        return;
                    }
                    bool gzipFile;
                    switch (Path.GetExtension(fileName))
                    {
                        case ".gkw":
                        case ".xml":
                            gzipFile = false;
                            break;
                        case ".gkwx":
                            gzipFile = true;
                            break;
                        default:
                            gzipFile = true;
                            break;
                    }
                    _logger.DebugFormat("Saving workspace to {0}", fileName);
                    Stream fileStream;
                    try
                    {
                        fileStream = saveWorkspaceDialog.OpenFile();
                    }
                    catch (SystemException exception)
                    {
                        _logger.Error("Problem encountered while attempting to save workspace", exception);
                        break;
                    }
                    using (fileStream)
                    using (Stream writeStream = gzipFile ? new GZipStream(fileStream, CompressionMode.Compress, true) : fileStream)
                        serializer.WriteObject(writeStream, workspace);
                    _logger.InfoFormat("Saved workspace to {0}", saveWorkspaceDialog.FileName);
                    break;
                case WorkspaceSource.Remote:
                    _logger.InfoFormat("Attempting to save remote workspace...");
                    MemoryStream stream = new MemoryStream();
                    serializer.WriteObject(stream, workspace);
                    string wsVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    string msg;
                    try
                    {
                        Program.UserSession.CommitWorkspaceRevision(_currentRemoteWorkspaceID, "", wsVersion, stream, out msg);
                    }
                    catch (Exception exception)
                    {
                        MessageBox.Show(this, "Could not save workspace: " + exception.Message);
                        break;
                    }
                    if (msg != null)
                    {
                        MessageBox.Show(this, "Could not save workspace: " + msg);
                        break;
                    }
                    btnSaveWorkspace.Enabled = true;
                    _logger.InfoFormat("Saved remote workspace.");
                    break;
                case WorkspaceSource.Friend:
                    MessageBox.Show(this, "You do not have permission to write over this shared workspace");
                    break;
                default:
                    throw new InvalidOperationException("Unexpected workspace source");
            }
        }

        private void btnSoundManager_Click(object sender, EventArgs e)
        {
            ShowSingleton<SoundManagerForm>();
        }

        public void ShowAdapterConfiguration(AdapterInfo _adapterInfo)
        {
            // PerformClick opens the adapter configurator or activates the open one; if none is
            // registered afterwards, no tab is shown.
            btnAdapterSettings.PerformClick();   // raise click event, then display the information
            Form _form;
            if (_singletonForms.TryGetValue(typeof(AdapterConfiguratorForm), out _form))
            {
                AdapterConfiguratorForm _frm = (AdapterConfiguratorForm)_form;
                _frm.ShowTab(_adapterInfo);
            }
        }

        private void MainForm_LocationOrSizeChanged(object sender, EventArgs e)
        {
            UpdateAuditTrailLocation();
        }

        private void UpdateAuditTrailLocation()
        {
            // Nothing happens until the trail exists. A hidden trail is not moved unless it is
            // waiting to be shown again after a restore.
            if (_auditTrailForm == null) return;
            if (!_auditTrailForm.Visible && !_showAuditOnRestore) return;
            // When minimized, the trail is hidden and flagged so DoUpdateAuditTrailLocation shows
            // it again on restore.
            if (WindowState == FormWindowState.Minimized)
            {
                ControlHelper.Post(_auditTrailForm, _auditTrailForm.Hide);
                _showAuditOnRestore = true;
                return;
            }
            // The flag merges bursts of move and size events into one posted update. If the post
            // fails, the flag is cleared so a later event can try again.
            if (!_isAuditTrailLocationUpdatePending)
            {
                _isAuditTrailLocationUpdatePending = true;
                if (!ControlHelper.Post(_auditTrailForm, DoUpdateAuditTrailLocation))
                {
                    _isAuditTrailLocationUpdatePending = false;
                }
            }
        }

        /// <summary>
        /// Set on the main thread and cleared on the audit trail's thread, hence volatile.
        /// </summary>
        private volatile bool _isAuditTrailLocationUpdatePending;

        /// <summary>
        /// Runs on the audit trail's thread and puts its top-left corner at the main form's
        /// top-right corner. With composition on, it adds (5, -5), so a right edge of 400 and top
        /// of 100 give (405, 95).
        /// </summary>
        private void DoUpdateAuditTrailLocation()
        {
            Rectangle bounds = Bounds;
            bool dwmEnabled = false;
            if (Environment.OSVersion.Version.Major > 5) // Vista or higher
                NativeMethods.DwmIsCompositionEnabled(out dwmEnabled);
            Point location = new Point(bounds.Right, bounds.Top);
            if (dwmEnabled) location += new Size(5, -5);
            // The trail's window state is set to Normal before the move so the new location takes
            // effect.
            _auditTrailForm.WindowState = FormWindowState.Normal;
            _auditTrailForm.Location = location;
            if (_showAuditOnRestore)
            {
                _auditTrailForm.Show();
                _showAuditOnRestore = false;
            }
            _isAuditTrailLocationUpdatePending = false;
        }

        /// <summary>
        /// Repositions the audit trail when desktop composition is turned on or off.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            // The base handler runs first so the form handles the message normally before the
            // trail is moved.
            base.WndProc(ref m);
            switch (m.Msg)
            {
                case WM_DWMCOMPOSITIONCHANGED:
                    UpdateAuditTrailLocation();
                    break;
            }
        }

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            // Keeps the audit trail stacked together with the main form whenever the main form is
            // activated.
            BringAuditTrailToFront();
        }

        /// <summary>
        /// Flipping TopMost twice leaves the value unchanged but re-stacks the window: first the
        /// trail on its own thread, then the main form, posted back.
        /// </summary>
        private void BringAuditTrailToFront()
        {
            if (_auditTrailForm == null) return;
            if (!_auditTrailForm.Visible) return;
            ControlHelper.Post(_auditTrailForm, () =>
            {
                _auditTrailForm.TopMost = !_auditTrailForm.TopMost;
                _auditTrailForm.TopMost = !_auditTrailForm.TopMost;
                ControlHelper.Post(this, () =>
                {
                    TopMost = !TopMost;
                    TopMost = !TopMost;
                });
            });
        }

        /// <summary>
        /// Size changes that keep the same window state are ignored; a change such as Minimized to
        /// Normal re-stacks the trail.
        /// </summary>
        private void MainForm_ClientSizeChanged(object sender, EventArgs e)
        {
            FormWindowState state = WindowState;
            if (_lastWindowState != state)
            {
                _lastWindowState = state;
                BringAuditTrailToFront();
            }
        }

        private void btnPositionManager_Click(object sender, EventArgs e)
        {
            ShowSingleton<PositionManagerForm>();
        }

        /// <summary>
        /// While the strategy menu is open, a left press on its button closes the menu and is
        /// swallowed, so the button's click does not open the menu again.
        /// </summary>
        private struct StrategyContextMenuMessageFilter : IMessageFilter
        {
            public bool PreFilterMessage(ref Message m)
            {
                MainForm currentMain = Form.ActiveForm as MainForm;
                if (currentMain == null || m.Msg != (int)MouseMessages.WM_LBUTTONDOWN ||
                    m.HWnd != currentMain.btnStrategyBuilder.Handle)
                    return false;
                currentMain.strategyContextMenu.Close();
                return true;
            }
        }

        void strategyContextMenu_Opened(object sender, EventArgs e)
        {
            // Added when the menu opens and removed when it closes.
            Application.AddMessageFilter(new StrategyContextMenuMessageFilter());
        }

        void strategyContextMenu_Closed(object sender, ToolStripDropDownClosedEventArgs e)
        {
            // A new instance is passed; being a field-less struct, it equals the one added in
            // Opened by value.
            Application.RemoveMessageFilter(new StrategyContextMenuMessageFilter());
        }

        private struct MarketWindowMenuMessageFilter : IMessageFilter
        {
            public bool PreFilterMessage(ref Message m)
            {
                MainForm currentMain = Form.ActiveForm as MainForm;
                // Same as the strategy filter, but both left and right presses on the market
                // button close its menu.
                if (currentMain == null || (m.Msg != (int)MouseMessages.WM_LBUTTONDOWN &&
                    m.Msg != (int)MouseMessages.WM_RBUTTONDOWN) || m.HWnd != currentMain.btnMarketWindow.Handle)
                    return false;
                currentMain.marketContextMenu.Close();
                return true;
            }
        }

        /// <summary>
        /// Under Mono an up-down box that sets its text to the text it already shows takes the next
        /// change of its text as its own, so a number typed there in one key was lost; a key pressed
        /// in its text box ends that, as .NET does when the text is set.
        /// </summary>
        private struct UpDownKeyMessageFilter : IMessageFilter
        {
            public bool PreFilterMessage(ref Message m)
            {
                // Runs only for key presses in a control whose parent is an up-down box. It clears
                // that box's private ChangingText through reflection and returns false, so the key
                // is still delivered.
                if (m.Msg == (int)MouseMessages.WM_KEYDOWN && Control.FromHandle(m.HWnd)?.Parent is UpDownBase box)
                    typeof(UpDownBase).GetProperty("ChangingText", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(box, false);
                return false;
            }
        }

        void marketContextMenu_Opened(object sender, EventArgs e)
        {
            Application.AddMessageFilter(new MarketWindowMenuMessageFilter());
        }

        void marketContextMenu_Closed(object sender, ToolStripDropDownClosedEventArgs e)
        {
            Application.RemoveMessageFilter(new MarketWindowMenuMessageFilter());
        }

        private void cmiInstrumentManager_Click(object sender, EventArgs e)
        {
            InstrumentManagerForm.Open();
        }

        /// <summary>
        /// True only between a single right press on the market button and its release.
        /// </summary>
        private bool _btnMarketWindow_RightClicking;

        private void btnMarketWindow_MouseDown(object sender, MouseEventArgs e)
        {
            _btnMarketWindow_RightClicking = e.Button == MouseButtons.Right && e.Clicks == 1;
        }

        private void btnMarketWindow_MouseUp(object sender, MouseEventArgs e)
        {
            // The menu opens only if the right button is released inside the button, so dragging
            // off before release cancels it.
            if (_btnMarketWindow_RightClicking)
            {
                if (btnMarketWindow.ClientRectangle.Contains(e.Location))
                    marketContextMenu.Show(btnMarketWindow, new Point(0, btnMarketWindow.Height), ToolStripDropDownDirection.BelowRight);
                _btnMarketWindow_RightClicking = false;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components owns the timer and both context menus, so they are disposed with it.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Designer layout: controls needed later are fields and the others are locals. Each
        /// button's Tag holds the hover text read by the MouseEnter handlers, and the form's move,
        /// size and state events drive the audit trail's docking.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblButtonText = new System.Windows.Forms.Label();
            this.btnOpenWorkspace = new System.Windows.Forms.Button();
            this.btnSaveWorkspace = new System.Windows.Forms.Button();
            this.btnMarketWindow = new System.Windows.Forms.Button();
            this.btnStrategyBuilder = new System.Windows.Forms.Button();
            this.btnAdapterSettings = new System.Windows.Forms.Button();
            this.btnMinimizeRestore = new System.Windows.Forms.Button();
            this.chkAlwaysOnTop = new System.Windows.Forms.CheckBox();
            this.pnlResponsive = new System.Windows.Forms.Panel();
            this.saveWorkspaceDialog = new System.Windows.Forms.SaveFileDialog();
            this.openWorkspaceDialog = new System.Windows.Forms.OpenFileDialog();
            this.strategyContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.btnAuditTrail = new System.Windows.Forms.Button();
            this.marketContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            System.Windows.Forms.ToolStripMenuItem cmiBookStacker = new System.Windows.Forms.ToolStripMenuItem();
            System.Windows.Forms.ToolStripMenuItem cmiFormula = new System.Windows.Forms.ToolStripMenuItem();
            System.Windows.Forms.Timer tmrResponsive = new System.Windows.Forms.Timer(this.components);
            System.Windows.Forms.ToolStripMenuItem cmiSpreadBanditStrategy = new System.Windows.Forms.ToolStripMenuItem();
            System.Windows.Forms.Panel pnlButtons = new System.Windows.Forms.Panel();
            System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            System.Windows.Forms.Button btnSaveWorkspaceAs = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnOrderBook = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnInstrumentExplorer = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnStrategyWindow = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnFormulaAudit = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnPositionManager = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnSoundManager = new System.Windows.Forms.Button();
            System.Windows.Forms.Button btnAbout = new System.Windows.Forms.Button();
            System.Windows.Forms.Label label1 = new System.Windows.Forms.Label();
            System.Windows.Forms.ToolStripMenuItem cmiInstrumentManager = new System.Windows.Forms.ToolStripMenuItem();
            pnlButtons.SuspendLayout();
            flowLayoutPanel1.SuspendLayout();
            this.strategyContextMenu.SuspendLayout();
            this.marketContextMenu.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmiBookStacker
            // 
            cmiBookStacker.ForeColor = System.Drawing.Color.White;
            cmiBookStacker.Image = global::BRINENOR.GK3.Properties.Resources.StrategyBuilder;
            cmiBookStacker.Name = "cmiBookStacker";
            cmiBookStacker.Size = new System.Drawing.Size(233, 38);
            cmiBookStacker.Text = "&Book Stacker Strategy";
            cmiBookStacker.Click += new System.EventHandler(this.cmiBookStacker_Click);
            // 
            // cmiFormula
            // 
            cmiFormula.ForeColor = System.Drawing.Color.White;
            cmiFormula.Image = global::BRINENOR.GK3.Properties.Resources.StrategyBuilder;
            cmiFormula.Name = "cmiFormula";
            cmiFormula.Size = new System.Drawing.Size(233, 38);
            cmiFormula.Text = "&Formula Strategy";
            cmiFormula.Click += new System.EventHandler(this.cmiFormula_Click);
            // 
            // tmrResponsive
            // 
            tmrResponsive.Enabled = true;
            tmrResponsive.Tick += new System.EventHandler(this.tmrResponsive_Tick);
            // 
            // cmiSpreadBanditStrategy
            // 
            cmiSpreadBanditStrategy.ForeColor = System.Drawing.Color.White;
            cmiSpreadBanditStrategy.Image = global::BRINENOR.GK3.Properties.Resources.StrategyBuilder;
            cmiSpreadBanditStrategy.Name = "cmiSpreadBanditStrategy";
            cmiSpreadBanditStrategy.Size = new System.Drawing.Size(233, 38);
            cmiSpreadBanditStrategy.Text = "SpreadBandit Strategy";
            cmiSpreadBanditStrategy.Click += new System.EventHandler(this.cmiSpreadBanditStrategy_Click);
            // 
            // pnlButtons
            // 
            pnlButtons.BackColor = System.Drawing.Color.Transparent;
            pnlButtons.Controls.Add(this.lblButtonText);
            pnlButtons.Controls.Add(flowLayoutPanel1);
            pnlButtons.Controls.Add(label1);
            pnlButtons.Controls.Add(this.pnlResponsive);
            pnlButtons.Dock = System.Windows.Forms.DockStyle.Left;
            pnlButtons.Location = new System.Drawing.Point(0, 0);
            pnlButtons.Name = "pnlButtons";
            pnlButtons.Size = new System.Drawing.Size(171, 313);
            pnlButtons.TabIndex = 16;
            // 
            // lblButtonText
            // 
            this.lblButtonText.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblButtonText.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold);
            this.lblButtonText.ForeColor = System.Drawing.Color.White;
            this.lblButtonText.Location = new System.Drawing.Point(0, 292);
            this.lblButtonText.Name = "lblButtonText";
            this.lblButtonText.Padding = new System.Windows.Forms.Padding(5, 0, 0, 0);
            this.lblButtonText.Size = new System.Drawing.Size(151, 21);
            this.lblButtonText.TabIndex = 13;
            this.lblButtonText.Text = "{ButtonText}";
            this.lblButtonText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblButtonText.Visible = false;
            // 
            // flowLayoutPanel1
            // 
            flowLayoutPanel1.Controls.Add(this.btnOpenWorkspace);
            flowLayoutPanel1.Controls.Add(this.btnSaveWorkspace);
            flowLayoutPanel1.Controls.Add(btnSaveWorkspaceAs);
            flowLayoutPanel1.Controls.Add(btnOrderBook);
            flowLayoutPanel1.Controls.Add(this.btnMarketWindow);
            flowLayoutPanel1.Controls.Add(btnInstrumentExplorer);
            flowLayoutPanel1.Controls.Add(btnStrategyWindow);
            flowLayoutPanel1.Controls.Add(this.btnStrategyBuilder);
            flowLayoutPanel1.Controls.Add(btnFormulaAudit);
            flowLayoutPanel1.Controls.Add(btnPositionManager);
            flowLayoutPanel1.Controls.Add(btnSoundManager);
            flowLayoutPanel1.Controls.Add(this.btnAdapterSettings);
            flowLayoutPanel1.Controls.Add(btnAbout);
            flowLayoutPanel1.Controls.Add(this.btnMinimizeRestore);
            flowLayoutPanel1.Controls.Add(this.chkAlwaysOnTop);
            flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
            flowLayoutPanel1.Location = new System.Drawing.Point(0, 16);
            flowLayoutPanel1.Name = "flowLayoutPanel1";
            flowLayoutPanel1.Padding = new System.Windows.Forms.Padding(3, 0, 3, 3);
            flowLayoutPanel1.Size = new System.Drawing.Size(171, 276);
            flowLayoutPanel1.TabIndex = 14;
            // 
            // btnOpenWorkspace
            // 
            this.btnOpenWorkspace.BackColor = System.Drawing.Color.Black;
            this.btnOpenWorkspace.FlatAppearance.BorderSize = 0;
            this.btnOpenWorkspace.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOpenWorkspace.Image = global::BRINENOR.GK3.Properties.Resources.OpenWorkspace;
            this.btnOpenWorkspace.Location = new System.Drawing.Point(6, 3);
            this.btnOpenWorkspace.Name = "btnOpenWorkspace";
            this.btnOpenWorkspace.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            this.btnOpenWorkspace.Size = new System.Drawing.Size(49, 49);
            this.btnOpenWorkspace.TabIndex = 0;
            this.btnOpenWorkspace.Tag = "Open Workspace";
            this.btnOpenWorkspace.UseVisualStyleBackColor = false;
            this.btnOpenWorkspace.Click += new System.EventHandler(this.btnOpenWorkspace_Click);
            this.btnOpenWorkspace.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            this.btnOpenWorkspace.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnSaveWorkspace
            // 
            this.btnSaveWorkspace.BackColor = System.Drawing.Color.Black;
            this.btnSaveWorkspace.Enabled = false;
            this.btnSaveWorkspace.FlatAppearance.BorderSize = 0;
            this.btnSaveWorkspace.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSaveWorkspace.Image = global::BRINENOR.GK3.Properties.Resources.SaveWorkspaceAs;
            this.btnSaveWorkspace.Location = new System.Drawing.Point(61, 3);
            this.btnSaveWorkspace.Name = "btnSaveWorkspace";
            this.btnSaveWorkspace.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            this.btnSaveWorkspace.Size = new System.Drawing.Size(49, 49);
            this.btnSaveWorkspace.TabIndex = 1;
            this.btnSaveWorkspace.Tag = "Save Workspace";
            this.btnSaveWorkspace.UseVisualStyleBackColor = false;
            this.btnSaveWorkspace.Click += new System.EventHandler(this.btnSaveWorkspace_Click);
            this.btnSaveWorkspace.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            this.btnSaveWorkspace.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnSaveWorkspaceAs
            // 
            btnSaveWorkspaceAs.BackColor = System.Drawing.Color.Black;
            btnSaveWorkspaceAs.FlatAppearance.BorderSize = 0;
            btnSaveWorkspaceAs.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnSaveWorkspaceAs.Image = global::BRINENOR.GK3.Properties.Resources.SaveWorkspace;
            btnSaveWorkspaceAs.Location = new System.Drawing.Point(116, 3);
            btnSaveWorkspaceAs.Name = "btnSaveWorkspaceAs";
            btnSaveWorkspaceAs.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnSaveWorkspaceAs.Size = new System.Drawing.Size(49, 49);
            btnSaveWorkspaceAs.TabIndex = 2;
            btnSaveWorkspaceAs.Tag = "Save Workspace As";
            btnSaveWorkspaceAs.UseVisualStyleBackColor = false;
            btnSaveWorkspaceAs.Click += new System.EventHandler(this.btnSaveWorkspaceAs_Click);
            btnSaveWorkspaceAs.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnSaveWorkspaceAs.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnOrderBook
            // 
            btnOrderBook.BackColor = System.Drawing.Color.Black;
            btnOrderBook.FlatAppearance.BorderSize = 0;
            btnOrderBook.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnOrderBook.Image = global::BRINENOR.GK3.Properties.Resources.OrderBook;
            btnOrderBook.Location = new System.Drawing.Point(6, 58);
            btnOrderBook.Name = "btnOrderBook";
            btnOrderBook.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnOrderBook.Size = new System.Drawing.Size(49, 49);
            btnOrderBook.TabIndex = 3;
            btnOrderBook.Tag = "Order Book";
            btnOrderBook.UseVisualStyleBackColor = false;
            btnOrderBook.Click += new System.EventHandler(this.btnOrderBook_Click);
            btnOrderBook.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnOrderBook.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnMarketWindow
            // 
            this.btnMarketWindow.BackColor = System.Drawing.Color.Black;
            this.btnMarketWindow.FlatAppearance.BorderSize = 0;
            this.btnMarketWindow.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMarketWindow.Image = global::BRINENOR.GK3.Properties.Resources.MarketGrid;
            this.btnMarketWindow.Location = new System.Drawing.Point(61, 58);
            this.btnMarketWindow.Name = "btnMarketWindow";
            this.btnMarketWindow.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            this.btnMarketWindow.Size = new System.Drawing.Size(49, 49);
            this.btnMarketWindow.TabIndex = 4;
            this.btnMarketWindow.Tag = "Market Window";
            this.btnMarketWindow.UseVisualStyleBackColor = false;
            this.btnMarketWindow.Click += new System.EventHandler(this.btnMarketWindow_Click);
            this.btnMarketWindow.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnMarketWindow_MouseDown);
            this.btnMarketWindow.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            this.btnMarketWindow.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            this.btnMarketWindow.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnMarketWindow_MouseUp);
            // 
            // btnInstrumentExplorer
            // 
            btnInstrumentExplorer.BackColor = System.Drawing.Color.Black;
            btnInstrumentExplorer.FlatAppearance.BorderSize = 0;
            btnInstrumentExplorer.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnInstrumentExplorer.Image = global::BRINENOR.GK3.Properties.Resources.InstrumentSearch;
            btnInstrumentExplorer.Location = new System.Drawing.Point(116, 58);
            btnInstrumentExplorer.Name = "btnInstrumentExplorer";
            btnInstrumentExplorer.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnInstrumentExplorer.Size = new System.Drawing.Size(49, 49);
            btnInstrumentExplorer.TabIndex = 5;
            btnInstrumentExplorer.Tag = "Instrument Explorer";
            btnInstrumentExplorer.UseVisualStyleBackColor = false;
            btnInstrumentExplorer.Click += new System.EventHandler(this.btnInstrumentExplorer_Click);
            btnInstrumentExplorer.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnInstrumentExplorer.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnStrategyWindow
            // 
            btnStrategyWindow.BackColor = System.Drawing.Color.Black;
            btnStrategyWindow.FlatAppearance.BorderSize = 0;
            btnStrategyWindow.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnStrategyWindow.Image = global::BRINENOR.GK3.Properties.Resources.StrategyWindow;
            btnStrategyWindow.Location = new System.Drawing.Point(6, 113);
            btnStrategyWindow.Name = "btnStrategyWindow";
            btnStrategyWindow.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnStrategyWindow.Size = new System.Drawing.Size(49, 49);
            btnStrategyWindow.TabIndex = 6;
            btnStrategyWindow.Tag = "Strategy Window";
            btnStrategyWindow.UseVisualStyleBackColor = false;
            btnStrategyWindow.Click += new System.EventHandler(this.btnStrategyWindow_Click);
            btnStrategyWindow.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnStrategyWindow.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnStrategyBuilder
            // 
            this.btnStrategyBuilder.BackColor = System.Drawing.Color.Black;
            this.btnStrategyBuilder.FlatAppearance.BorderSize = 0;
            this.btnStrategyBuilder.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnStrategyBuilder.Image = global::BRINENOR.GK3.Properties.Resources.StrategyBuilder1;
            this.btnStrategyBuilder.Location = new System.Drawing.Point(61, 113);
            this.btnStrategyBuilder.Name = "btnStrategyBuilder";
            this.btnStrategyBuilder.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            this.btnStrategyBuilder.Size = new System.Drawing.Size(49, 49);
            this.btnStrategyBuilder.TabIndex = 7;
            this.btnStrategyBuilder.Tag = "Strategy Builder";
            this.btnStrategyBuilder.UseVisualStyleBackColor = false;
            this.btnStrategyBuilder.Click += new System.EventHandler(this.btnStrategyBuilder_Click);
            this.btnStrategyBuilder.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            this.btnStrategyBuilder.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnFormulaAudit
            // 
            btnFormulaAudit.BackColor = System.Drawing.Color.Black;
            btnFormulaAudit.FlatAppearance.BorderSize = 0;
            btnFormulaAudit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnFormulaAudit.Image = global::BRINENOR.GK3.Properties.Resources.FormulaAudit;
            btnFormulaAudit.Location = new System.Drawing.Point(116, 113);
            btnFormulaAudit.Name = "btnFormulaAudit";
            btnFormulaAudit.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnFormulaAudit.Size = new System.Drawing.Size(49, 49);
            btnFormulaAudit.TabIndex = 8;
            btnFormulaAudit.Tag = "Formula Audit";
            btnFormulaAudit.UseVisualStyleBackColor = false;
            btnFormulaAudit.Click += new System.EventHandler(this.btnFormulaAudit_Click);
            btnFormulaAudit.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnFormulaAudit.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnPositionManager
            // 
            btnPositionManager.BackColor = System.Drawing.Color.Black;
            btnPositionManager.FlatAppearance.BorderSize = 0;
            btnPositionManager.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnPositionManager.Image = global::BRINENOR.GK3.Properties.Resources.PositionManager;
            btnPositionManager.Location = new System.Drawing.Point(6, 168);
            btnPositionManager.Name = "btnPositionManager";
            btnPositionManager.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnPositionManager.Size = new System.Drawing.Size(49, 49);
            btnPositionManager.TabIndex = 17;
            btnPositionManager.Tag = "Position Manager";
            btnPositionManager.UseVisualStyleBackColor = false;
            btnPositionManager.Click += new System.EventHandler(this.btnPositionManager_Click);
            btnPositionManager.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnPositionManager.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnSoundManager
            // 
            btnSoundManager.BackColor = System.Drawing.Color.Black;
            btnSoundManager.FlatAppearance.BorderSize = 0;
            btnSoundManager.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnSoundManager.Image = global::BRINENOR.GK3.Properties.Resources.SoundManager;
            btnSoundManager.Location = new System.Drawing.Point(61, 168);
            btnSoundManager.Name = "btnSoundManager";
            btnSoundManager.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnSoundManager.Size = new System.Drawing.Size(49, 49);
            btnSoundManager.TabIndex = 9;
            btnSoundManager.Tag = "Sound Manager";
            btnSoundManager.UseVisualStyleBackColor = false;
            btnSoundManager.Click += new System.EventHandler(this.btnSoundManager_Click);
            btnSoundManager.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnSoundManager.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnAdapterSettings
            // 
            this.btnAdapterSettings.BackColor = System.Drawing.Color.Black;
            this.btnAdapterSettings.FlatAppearance.BorderSize = 0;
            this.btnAdapterSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAdapterSettings.Image = global::BRINENOR.GK3.Properties.Resources.AdapterSettings;
            this.btnAdapterSettings.Location = new System.Drawing.Point(116, 168);
            this.btnAdapterSettings.Name = "btnAdapterSettings";
            this.btnAdapterSettings.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            this.btnAdapterSettings.Size = new System.Drawing.Size(49, 49);
            this.btnAdapterSettings.TabIndex = 11;
            this.btnAdapterSettings.Tag = "Adapter Settings";
            this.btnAdapterSettings.UseVisualStyleBackColor = false;
            this.btnAdapterSettings.Click += new System.EventHandler(this.btnAdapterSettings_Click);
            this.btnAdapterSettings.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            this.btnAdapterSettings.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnAbout
            // 
            btnAbout.BackColor = System.Drawing.Color.Black;
            btnAbout.FlatAppearance.BorderSize = 0;
            btnAbout.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnAbout.Image = global::BRINENOR.GK3.Properties.Resources.About;
            btnAbout.Location = new System.Drawing.Point(6, 223);
            btnAbout.Name = "btnAbout";
            btnAbout.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            btnAbout.Size = new System.Drawing.Size(49, 49);
            btnAbout.TabIndex = 12;
            btnAbout.Tag = "About";
            btnAbout.UseVisualStyleBackColor = false;
            btnAbout.Click += new System.EventHandler(this.btnAbout_Click);
            btnAbout.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            btnAbout.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // btnMinimizeRestore
            // 
            this.btnMinimizeRestore.BackColor = System.Drawing.Color.Black;
            this.btnMinimizeRestore.FlatAppearance.BorderSize = 0;
            this.btnMinimizeRestore.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMinimizeRestore.Image = global::BRINENOR.GK3.Properties.Resources.MinimizeWindow;
            this.btnMinimizeRestore.Location = new System.Drawing.Point(61, 223);
            this.btnMinimizeRestore.Name = "btnMinimizeRestore";
            this.btnMinimizeRestore.Padding = new System.Windows.Forms.Padding(0, 0, 1, 1);
            this.btnMinimizeRestore.Size = new System.Drawing.Size(49, 49);
            this.btnMinimizeRestore.TabIndex = 13;
            this.btnMinimizeRestore.Tag = "Minimize Windows";
            this.btnMinimizeRestore.UseVisualStyleBackColor = false;
            this.btnMinimizeRestore.Click += new System.EventHandler(this.btnMinMax_Click);
            this.btnMinimizeRestore.MouseEnter += new System.EventHandler(this.btn_MouseEnter);
            this.btnMinimizeRestore.MouseLeave += new System.EventHandler(this.btn_MouseLeave);
            // 
            // chkAlwaysOnTop
            // 
            this.chkAlwaysOnTop.Appearance = System.Windows.Forms.Appearance.Button;
            this.chkAlwaysOnTop.BackColor = System.Drawing.Color.FromArgb(254, 255, 255);
            this.chkAlwaysOnTop.FlatAppearance.BorderSize = 2;
            this.chkAlwaysOnTop.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White;
            this.chkAlwaysOnTop.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White;
            this.chkAlwaysOnTop.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkAlwaysOnTop.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.75F);
            this.chkAlwaysOnTop.Image = global::BRINENOR.GK3.Properties.Resources.AlwaysOnBottom;
            this.chkAlwaysOnTop.Location = new System.Drawing.Point(116, 223);
            this.chkAlwaysOnTop.Name = "chkAlwaysOnTop";
            this.chkAlwaysOnTop.Size = new System.Drawing.Size(49, 49);
            this.chkAlwaysOnTop.TabIndex = 16;
            this.chkAlwaysOnTop.Tag = "Always On Top";
            this.chkAlwaysOnTop.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.chkAlwaysOnTop.UseVisualStyleBackColor = false;
            this.chkAlwaysOnTop.CheckedChanged += new System.EventHandler(this.chkAlwaysOnTop_CheckedChanged);
            this.chkAlwaysOnTop.MouseEnter += new System.EventHandler(this.chkAlwaysOnTop_MouseEnter);
            this.chkAlwaysOnTop.MouseLeave += new System.EventHandler(this.chkAlwaysOnTop_MouseLeave);
            // 
            // label1
            // 
            label1.Dock = System.Windows.Forms.DockStyle.Top;
            label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold);
            label1.ForeColor = System.Drawing.Color.White;
            label1.Location = new System.Drawing.Point(0, 0);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(171, 16);
            label1.TabIndex = 15;
            label1.Text = "BRINENOR Gatekeeper 3";
            label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // pnlResponsive
            // 
            this.pnlResponsive.BackColor = System.Drawing.Color.White;
            this.pnlResponsive.Location = new System.Drawing.Point(157, 298);
            this.pnlResponsive.Name = "pnlResponsive";
            this.pnlResponsive.Size = new System.Drawing.Size(8, 8);
            this.pnlResponsive.TabIndex = 18;
            // 
            // cmiInstrumentManager
            // 
            cmiInstrumentManager.ForeColor = System.Drawing.Color.White;
            cmiInstrumentManager.Image = global::BRINENOR.GK3.Properties.Resources.MarketGrid;
            cmiInstrumentManager.Name = "cmiInstrumentManager";
            cmiInstrumentManager.Size = new System.Drawing.Size(221, 38);
            cmiInstrumentManager.Text = "&Instrument Manager";
            cmiInstrumentManager.Click += new System.EventHandler(this.cmiInstrumentManager_Click);
            // 
            // saveWorkspaceDialog
            // 
            this.saveWorkspaceDialog.DefaultExt = "gkw";
            this.saveWorkspaceDialog.Filter = "GK3 Compressed Workspace (*.gkwx)|*.gkwx|GK3 Workspace (*.gkw)|*.gkw";
            this.saveWorkspaceDialog.SupportMultiDottedExtensions = true;
            this.saveWorkspaceDialog.Title = "Save Workspace";
            this.saveWorkspaceDialog.FileOk += new System.ComponentModel.CancelEventHandler(this.saveWorkspaceDialog_FileOk);
            // 
            // openWorkspaceDialog
            // 
            this.openWorkspaceDialog.Filter = "GK3 Workspace (*.gkwx, *.gkw)|*.gkwx;*.gkw|All Files (*.*)|*";
            this.openWorkspaceDialog.SupportMultiDottedExtensions = true;
            this.openWorkspaceDialog.Title = "Open Workspace";
            this.openWorkspaceDialog.FileOk += new System.ComponentModel.CancelEventHandler(this.openWorkspaceDialog_FileOk);
            // 
            // strategyContextMenu
            // 
            this.strategyContextMenu.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.strategyContextMenu.Font = new System.Drawing.Font("Segoe UI Semibold", 10F);
            this.strategyContextMenu.ImageScalingSize = new System.Drawing.Size(32, 32);
            this.strategyContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            cmiFormula,
            cmiBookStacker,
            cmiSpreadBanditStrategy});
            this.strategyContextMenu.Name = "contextMenuStrip1";
            this.strategyContextMenu.Size = new System.Drawing.Size(234, 118);
            this.strategyContextMenu.Closed += new System.Windows.Forms.ToolStripDropDownClosedEventHandler(this.strategyContextMenu_Closed);
            this.strategyContextMenu.Opened += new System.EventHandler(this.strategyContextMenu_Opened);
            // 
            // btnAuditTrail
            // 
            this.btnAuditTrail.BackColor = System.Drawing.Color.White;
            this.btnAuditTrail.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnAuditTrail.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAuditTrail.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnAuditTrail.Location = new System.Drawing.Point(171, 0);
            this.btnAuditTrail.Name = "btnAuditTrail";
            this.btnAuditTrail.Size = new System.Drawing.Size(30, 313);
            this.btnAuditTrail.TabIndex = 2005;
            this.btnAuditTrail.Tag = "Audit Trail";
            this.btnAuditTrail.Text = "►";
            this.btnAuditTrail.UseVisualStyleBackColor = false;
            this.btnAuditTrail.Click += new System.EventHandler(this.btnAuditTrail_Click);
            this.btnAuditTrail.MouseEnter += new System.EventHandler(this.btnAuditTrail_MouseEnter);
            this.btnAuditTrail.MouseLeave += new System.EventHandler(this.btnAuditTrail_MouseLeave);
            // 
            // marketContextMenu
            // 
            this.marketContextMenu.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.marketContextMenu.Font = new System.Drawing.Font("Segoe UI Semibold", 10F);
            this.marketContextMenu.ImageScalingSize = new System.Drawing.Size(32, 32);
            this.marketContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            cmiInstrumentManager});
            this.marketContextMenu.Name = "contextMenuStrip1";
            this.marketContextMenu.Size = new System.Drawing.Size(222, 42);
            this.marketContextMenu.Closed += new System.Windows.Forms.ToolStripDropDownClosedEventHandler(this.marketContextMenu_Closed);
            this.marketContextMenu.Opened += new System.EventHandler(this.marketContextMenu_Opened);
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.ClientSize = new System.Drawing.Size(201, 313);
            this.Controls.Add(this.btnAuditTrail);
            this.Controls.Add(pnlButtons);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "MainForm";
            this.Text = "GK3";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.MainForm_FormClosed);
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.ClientSizeChanged += new System.EventHandler(this.MainForm_ClientSizeChanged);
            this.LocationChanged += new System.EventHandler(this.MainForm_LocationOrSizeChanged);
            this.SizeChanged += new System.EventHandler(this.MainForm_LocationOrSizeChanged);
            pnlButtons.ResumeLayout(false);
            flowLayoutPanel1.ResumeLayout(false);
            this.strategyContextMenu.ResumeLayout(false);
            this.marketContextMenu.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        /// <summary>
        /// Container created in InitializeComponent that owns the timer and the context menus,
        /// released in Dispose.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label lblButtonText;
        private System.Windows.Forms.Button btnAuditTrail;
        private System.Windows.Forms.SaveFileDialog saveWorkspaceDialog;
        private System.Windows.Forms.OpenFileDialog openWorkspaceDialog;
        private System.Windows.Forms.Button btnOpenWorkspace;
        private System.Windows.Forms.ContextMenuStrip strategyContextMenu;
        private System.Windows.Forms.Button btnStrategyBuilder;
        private System.Windows.Forms.CheckBox chkAlwaysOnTop;
        private System.Windows.Forms.Button btnAdapterSettings;
        private System.Windows.Forms.Button btnMinimizeRestore;
        private System.Windows.Forms.Panel pnlResponsive;
        private System.Windows.Forms.Button btnSaveWorkspace;
        private System.Windows.Forms.ContextMenuStrip marketContextMenu;
        private System.Windows.Forms.Button btnMarketWindow;
    }
}
