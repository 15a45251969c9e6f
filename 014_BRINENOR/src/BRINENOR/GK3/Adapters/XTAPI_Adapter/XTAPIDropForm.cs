using System.Drawing;
using System.Windows.Forms;

namespace BRINENOR.GK3.Adapters.XTAPI_Adapter
{
    /// <summary>
    /// A small window that stays on top, onto which instruments are dragged from the gateway's
    /// windows; its handle is registered with the gateway's drop handler.
    /// </summary>
    internal sealed class XTAPIDropForm : Form
    {
        public XTAPIDropForm()
        {
            Text = "XTAPI";
            TopMost = true;
            ShowInTaskbar = false;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ClientSize = new Size(180, 60);
            Controls.Add(new Label { Text = "Drop instruments here", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        }
    }
}
