using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.GK3.Strategies;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Asks which of the open strategy windows a new strategy goes into, then hands both to the
    /// strategy manager. Closed without a choice, the strategy is dropped.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class SelectStrategyListForm : Form
    {
        private readonly StrategyBase _strategy;
        private readonly ListBox lstWindows;
        private bool _added;

        public SelectStrategyListForm(IEnumerable<StrategyListForm> windows, StrategyBase strategy)
        {
            _strategy = strategy;
            var lblQuestion = new Label { Text = "Add " + strategy.Name + " to:", Location = new Point(12, 12), Size = new Size(260, 20) };
            lstWindows = new ListBox { Location = new Point(12, 36), Size = new Size(260, 120), DisplayMember = "Text" };
            lstWindows.Items.AddRange(windows.Cast<object>().ToArray());
            lstWindows.SelectedIndex = 0;
            var btnOK = new Button { Text = "OK", Location = new Point(116, 164), Size = new Size(75, 23) };
            var btnCancel = new Button { Text = "Cancel", Location = new Point(197, 164), Size = new Size(75, 23), DialogResult = DialogResult.Cancel };
            btnOK.Click += (sender, e) => AddToSelectedWindow();
            lstWindows.DoubleClick += (sender, e) => AddToSelectedWindow();
            btnCancel.Click += (sender, e) => Close();
            SuspendLayout();
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            ClientSize = new Size(284, 199);
            Controls.AddRange(new Control[] { lblQuestion, lstWindows, btnOK, btnCancel });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SelectStrategyListForm";
            Text = "Select Strategy Window";
            ResumeLayout(false);
        }

        private void AddToSelectedWindow()
        {
            var window = (StrategyListForm)lstWindows.SelectedItem;
            if (window == null || window.IsDisposed) return;
            _added = true;
            Program.StrategyManager.Add(_strategy, window);
            Close();
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (!_added) _strategy.Dispose();
            base.OnFormClosed(e);
        }
    }
}
