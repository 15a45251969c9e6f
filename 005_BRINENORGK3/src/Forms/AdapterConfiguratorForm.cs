using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.GK3.Controls;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Adapter Settings: a tab for each adapter the core found, holding its settings editor. Save
    /// keeps the values that are typed; Launch saves and starts the adapter, Close stops it.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class AdapterConfiguratorForm : Form
    {
        private readonly Dictionary<AdapterInfo, TabPage> _tabs = new Dictionary<AdapterInfo, TabPage>();
        private TabControl tabAdapters;
        private Label lblState;
        private Button btnSave;
        private Button btnLaunch;
        private Button btnClose;

        public AdapterConfiguratorForm()
        {
            InitializeComponent();
            foreach (AdapterInfo info in Core.AdapterManager.Adapters.Values.OrderBy(info => info.Name))
            {
                var configurator = new AdapterConfigurator { Dock = DockStyle.Fill, IsWELVANIX = info.Name == "WELVANIX" };
                configurator.ConfigurableFields = info.OfflineConfigFields;
                var tab = new TabPage(info.Name) { Tag = info };
                tab.Controls.Add(configurator);
                tabAdapters.TabPages.Add(tab);
                _tabs.Add(info, tab);
                info.RuntimeChanged += Adapter_RuntimeChanged;
            }
            UpdateState();
        }

        /// <summary>Brings the tab of the given adapter to the front.</summary>
        public void ShowTab(AdapterInfo adapterInfo)
        {
            TabPage tab;
            if (adapterInfo != null && _tabs.TryGetValue(adapterInfo, out tab))
                tabAdapters.SelectedTab = tab;
        }

        private AdapterInfo SelectedAdapter
        {
            get { return tabAdapters.SelectedTab == null ? null : (AdapterInfo)tabAdapters.SelectedTab.Tag; }
        }

        private AdapterConfigurator SelectedConfigurator
        {
            get { return tabAdapters.SelectedTab == null ? null : (AdapterConfigurator)tabAdapters.SelectedTab.Controls[0]; }
        }

        private void UpdateState()
        {
            AdapterInfo info = SelectedAdapter;
            bool running = info != null && info.Runtime != null;
            lblState.Text = info == null ? "No adapters were found." : info.Name + (running ? " is running." : " is not running.");
            btnSave.Enabled = info != null;
            btnLaunch.Enabled = info != null && !running;
            btnClose.Enabled = running;
        }

        private void Adapter_RuntimeChanged(object sender, EventArgs e)
        {
            if (IsHandleCreated) this.Post(UpdateState);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            SelectedConfigurator.CommitValues();
        }

        /// <summary>A launch blocks until the adapter is up, so it runs off the UI thread.</summary>
        private void btnLaunch_Click(object sender, EventArgs e)
        {
            AdapterInfo info = SelectedAdapter;
            SelectedConfigurator.CommitValues();
            btnLaunch.Enabled = false;
            lblState.Text = "Launching " + info.Name + "...";
            Task.Factory.StartNew(() => info.Connect()).ContinueWith(task =>
            {
                if (IsDisposed) return;
                UpdateState();
                if (task.IsFaulted || !task.Result)
                    lblState.Text = info.Name + " could not be launched; the audit trail says why.";
            }, TaskScheduler.FromCurrentSynchronizationContext());
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            AdapterInfo info = SelectedAdapter;
            Task.Factory.StartNew(info.Disconnect);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            foreach (AdapterInfo info in _tabs.Keys)
                info.RuntimeChanged -= Adapter_RuntimeChanged;
            base.OnFormClosed(e);
        }

        private void InitializeComponent()
        {
            tabAdapters = new TabControl();
            lblState = new Label();
            btnSave = new Button();
            btnLaunch = new Button();
            btnClose = new Button();
            var pnlButtons = new Panel();
            SuspendLayout();
            tabAdapters.Dock = DockStyle.Fill;
            tabAdapters.SelectedIndexChanged += (sender, e) => UpdateState();
            pnlButtons.Dock = DockStyle.Bottom;
            pnlButtons.Size = new Size(504, 36);
            lblState.Location = new Point(8, 2);
            lblState.Size = new Size(250, 32);
            btnSave.Text = "Save";
            btnSave.Location = new Point(262, 6);
            btnSave.Click += btnSave_Click;
            btnLaunch.Text = "Launch";
            btnLaunch.Location = new Point(342, 6);
            btnLaunch.Click += btnLaunch_Click;
            btnClose.Text = "Close";
            btnClose.Location = new Point(422, 6);
            btnClose.Click += btnClose_Click;
            foreach (Button button in new[] { btnSave, btnLaunch, btnClose })
            {
                button.Size = new Size(75, 23);
                button.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            }
            pnlButtons.Controls.AddRange(new Control[] { lblState, btnSave, btnLaunch, btnClose });
            ClientSize = new Size(504, 360);
            Controls.Add(tabAdapters);
            Controls.Add(pnlButtons);
            MinimumSize = new Size(420, 240);
            Name = "AdapterConfiguratorForm";
            Text = "Adapter Settings";
            ResumeLayout(false);
        }
    }
}
