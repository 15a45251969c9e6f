using System;
using System.Drawing;
using System.Windows.Forms;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Save Workspace As: asks whether the workspace goes to a local file or to the account
    /// service. Mode stays Cancel unless one of the two is chosen.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class SaveWorkSpaceDialogForm : Form
    {
        public WorkspaceSaveMode Mode { get; private set; }

        public SaveWorkSpaceDialogForm()
        {
            Mode = WorkspaceSaveMode.Cancel;
            var lblQuestion = new Label { Text = "Where should the workspace be saved?", Location = new Point(12, 12), Size = new Size(300, 20) };
            var btnLocal = new Button { Text = "Local File", Location = new Point(12, 40), Size = new Size(95, 23) };
            var btnRemote = new Button { Text = "My Workspaces", Location = new Point(113, 40), Size = new Size(95, 23) };
            var btnCancel = new Button { Text = "Cancel", Location = new Point(214, 40), Size = new Size(95, 23), DialogResult = DialogResult.Cancel };
            btnLocal.Click += (sender, e) => Choose(WorkspaceSaveMode.Local);
            btnRemote.Click += (sender, e) => Choose(WorkspaceSaveMode.Remote);
            SuspendLayout();
            CancelButton = btnCancel;
            ClientSize = new Size(322, 76);
            Controls.AddRange(new Control[] { lblQuestion, btnLocal, btnRemote, btnCancel });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SaveWorkSpaceDialogForm";
            Text = "Save Workspace As";
            ResumeLayout(false);
        }

        private void Choose(WorkspaceSaveMode mode)
        {
            Mode = mode;
            DialogResult = DialogResult.OK;
        }
    }
}
