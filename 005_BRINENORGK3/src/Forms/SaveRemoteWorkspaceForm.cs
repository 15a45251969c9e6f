using System;
using System.Drawing;
using System.Windows.Forms;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Asks for the name and comment of a workspace saved to the account service. OK needs a name.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class SaveRemoteWorkspaceForm : Form
    {
        private readonly TextBox txtName;
        private readonly TextBox txtComment;

        public string WorkspaceName
        {
            get { return txtName.Text.Trim(); }
        }

        public string Comment
        {
            get { return txtComment.Text; }
        }

        public SaveRemoteWorkspaceForm()
        {
            var lblName = new Label { Text = "Name:", Location = new Point(12, 15), Size = new Size(70, 20) };
            txtName = new TextBox { Location = new Point(85, 12), Size = new Size(230, 20) };
            var lblComment = new Label { Text = "Comment:", Location = new Point(12, 41), Size = new Size(70, 20) };
            txtComment = new TextBox { Location = new Point(85, 38), Size = new Size(230, 60), Multiline = true };
            var btnOK = new Button { Text = "OK", Location = new Point(159, 106), Size = new Size(75, 23), Enabled = false };
            var btnCancel = new Button { Text = "Cancel", Location = new Point(240, 106), Size = new Size(75, 23), DialogResult = DialogResult.Cancel };
            txtName.TextChanged += (sender, e) => btnOK.Enabled = WorkspaceName.Length > 0;
            btnOK.Click += (sender, e) => DialogResult = DialogResult.OK;
            SuspendLayout();
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            ClientSize = new Size(327, 141);
            Controls.AddRange(new Control[] { lblName, txtName, lblComment, txtComment, btnOK, btnCancel });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SaveRemoteWorkspaceForm";
            Text = "Save to My Workspaces";
            ResumeLayout(false);
        }
    }
}
