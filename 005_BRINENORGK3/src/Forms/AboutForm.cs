using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// The about box: the program's name and version, who is logged in, and the versions of the
    /// program's own assemblies and of the adapters that were found.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class AboutForm : Form
    {
        private Label lblTitle;
        private Label lblUser;
        private ListView lvAssemblies;
        private Button btnOK;

        public AboutForm()
        {
            InitializeComponent();
            AssemblyName program = Assembly.GetExecutingAssembly().GetName();
            lblTitle.Text = string.Format("GK3 {0}", program.Version);
            if (Program.UserSession != null)
                lblUser.Text = "Logged in as " + Program.UserSession.Username;
            foreach (AssemblyName name in AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetName())
                .Where(n => n.Name.StartsWith("BRINENOR", StringComparison.Ordinal) || n.Name == "JALVANEX" || n.Name == "log4net")
                .OrderBy(n => n.Name))
                lvAssemblies.Items.Add(new ListViewItem(new[] { name.Name, name.Version.ToString() }));
            if (Core.AdapterManager != null)
                foreach (AdapterInfo adapter in Core.AdapterManager.Adapters.Values)
                    lvAssemblies.Items.Add(new ListViewItem(new[] { adapter.Name + " adapter", adapter.AssemblyName.Version.ToString() }));
        }

        private void InitializeComponent()
        {
            lblTitle = new Label();
            lblUser = new Label();
            lvAssemblies = new ListView();
            btnOK = new Button();
            SuspendLayout();
            lblTitle.Font = new Font("Arial", 14F, FontStyle.Bold);
            lblTitle.Location = new Point(12, 12);
            lblTitle.Size = new Size(360, 28);
            lblUser.Location = new Point(12, 44);
            lblUser.Size = new Size(360, 20);
            lvAssemblies.Columns.Add("Assembly", 240);
            lvAssemblies.Columns.Add("Version", 100);
            lvAssemblies.FullRowSelect = true;
            lvAssemblies.HeaderStyle = ColumnHeaderStyle.Nonclickable;
            lvAssemblies.Location = new Point(12, 70);
            lvAssemblies.Size = new Size(360, 150);
            lvAssemblies.View = View.Details;
            btnOK.DialogResult = DialogResult.OK;
            btnOK.Location = new Point(297, 230);
            btnOK.Size = new Size(75, 23);
            btnOK.Text = "OK";
            btnOK.Click += (sender, e) => Close();
            AcceptButton = btnOK;
            CancelButton = btnOK;
            ClientSize = new Size(384, 265);
            Controls.AddRange(new Control[] { lblTitle, lblUser, lvAssemblies, btnOK });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "AboutForm";
            Text = "About GK3";
            ResumeLayout(false);
        }
    }
}
