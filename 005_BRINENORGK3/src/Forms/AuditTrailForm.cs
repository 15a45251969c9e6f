using System;
using System.Drawing;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// The audit trail window: the live log of the program, docked beside the launcher. It runs on
    /// a thread of its own (under Mono on the launcher's), is a tool window that does not take the
    /// focus when shown, and shows itself when a warning or worse is logged.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class AuditTrailForm : Form
    {
        private const int WM_NCACTIVATE = 0x0086;
        private const int WS_EX_TOOLWINDOW = 0x00000080, WS_EX_NOACTIVATE = 0x08000000;

        private AuditTrail auditTrail;

        /// <summary>
        /// Raised when the window's frame is activated or deactivated, so the launcher can keep the
        /// two windows stacked together.
        /// </summary>
        public event EventHandler NCActivated;

        public AuditTrailForm(MainForm owner)
        {
            InitializeComponent();
            Height = owner.Height;
            auditTrail.LogShow += auditTrail_LogShow;
            auditTrail.AttachToLogger();
            // The handle belongs to this thread from the start, so the launcher can post to the
            // form before it is first shown.
            CreateHandlePublic();
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams createParams = base.CreateParams;
                createParams.ExStyle |= WS_EX_TOOLWINDOW | WS_EX_NOACTIVATE;
                return createParams;
            }
        }

        protected override bool ShowWithoutActivation
        {
            get { return true; }
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            if (m.Msg == WM_NCACTIVATE)
            {
                EventHandler handler = NCActivated;
                if (handler != null) handler(this, EventArgs.Empty);
            }
        }

        private void auditTrail_LogShow(object sender, EventArgs e)
        {
            if (!Visible) Show();
        }

        private void InitializeComponent()
        {
            auditTrail = new AuditTrail();
            SuspendLayout();
            auditTrail.Dock = DockStyle.Fill;
            auditTrail.Name = "auditTrail";
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(531, 313);
            Controls.Add(auditTrail);
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            Name = "AuditTrailForm";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            Text = "Audit Trail";
            ResumeLayout(false);
        }
    }
}
