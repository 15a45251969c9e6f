using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Strategies;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Clone Range: copies a strategy onto each option of a strike range. The options are those of
    /// the strategy's primary instrument's underlying and expiry, calls, puts or both, with a
    /// strike from Low to High; each copy gets that option as its primary and goes into the
    /// strategy window it came from.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class RangeCloneForm : Form
    {
        private readonly StrategyBase _strategy;
        private readonly StrategyListForm _window;
        private readonly IInstrumentGreek _primary;
        private NumericUpDown nudLow;
        private NumericUpDown nudHigh;
        private CheckBox chkCalls;
        private CheckBox chkPuts;
        private ListBox lstOptions;
        private Button btnClone;

        public RangeCloneForm(StrategyBase strategy, StrategyListForm window)
        {
            _strategy = strategy;
            _window = window;
            _primary = strategy.Instruments.Primary as IInstrumentGreek;
            InitializeComponent();
            if (_primary == null || _primary.Underlying == null || !_primary.Strike.HasValue)
            {
                Text = "Clone Range: the primary instrument is not an option with an underlying";
                btnClone.Enabled = false;
                return;
            }
            Text = "Clone Range of " + strategy.Name;
            decimal strike = (decimal)_primary.Strike.Value;
            nudLow.Value = nudHigh.Value = strike;
            chkCalls.Checked = _primary.CallPut == CallPut.Call;
            chkPuts.Checked = _primary.CallPut == CallPut.Put;
            foreach (Control control in new Control[] { nudLow, nudHigh, chkCalls, chkPuts })
                control.Click += (sender, e) => UpdateOptions();
            nudLow.ValueChanged += (sender, e) => UpdateOptions();
            nudHigh.ValueChanged += (sender, e) => UpdateOptions();
            UpdateOptions();
        }

        /// <summary>The options in the range, by strike, the strategy's own primary left out.</summary>
        private List<IInstrumentGreek> OptionsInRange()
        {
            double low = (double)nudLow.Value, high = (double)nudHigh.Value;
            return Program.Instruments.Consume(view => view.OfType<IInstrumentGreek>().Where(option =>
                    option != _primary && option.Underlying == _primary.Underlying && option.Expiry == _primary.Expiry &&
                    option.Strike.HasValue && option.Strike.Value >= low && option.Strike.Value <= high &&
                    (option.CallPut == CallPut.Call && chkCalls.Checked || option.CallPut == CallPut.Put && chkPuts.Checked))
                .OrderBy(option => option.Strike.Value).ThenBy(option => option.CallPut).ToList());
        }

        private void UpdateOptions()
        {
            lstOptions.Items.Clear();
            foreach (IInstrumentGreek option in OptionsInRange())
                lstOptions.Items.Add(option.ShortDescription);
        }

        private void btnClone_Click(object sender, EventArgs e)
        {
            foreach (IInstrumentGreek option in OptionsInRange())
                Program.StrategyManager.CloneWithNewPrimary(_strategy, _window, option);
            Close();
        }

        private void InitializeComponent()
        {
            nudLow = new NumericUpDown();
            nudHigh = new NumericUpDown();
            chkCalls = new CheckBox();
            chkPuts = new CheckBox();
            lstOptions = new ListBox();
            btnClone = new Button();
            var btnCancel = new Button();
            SuspendLayout();
            Controls.Add(new Label { Text = "Low strike:", Location = new Point(12, 14), Size = new Size(70, 20) });
            Controls.Add(new Label { Text = "High strike:", Location = new Point(12, 40), Size = new Size(70, 20) });
            foreach (NumericUpDown nud in new[] { nudLow, nudHigh })
            {
                nud.DecimalPlaces = 4;
                nud.Maximum = 10000000;
                nud.Minimum = -10000000;
                nud.Size = new Size(110, 20);
            }
            nudLow.Location = new Point(85, 12);
            nudHigh.Location = new Point(85, 38);
            chkCalls.Text = "Calls";
            chkCalls.Location = new Point(210, 12);
            chkPuts.Text = "Puts";
            chkPuts.Location = new Point(210, 38);
            lstOptions.Location = new Point(12, 66);
            lstOptions.Size = new Size(300, 160);
            btnClone.Text = "Clone";
            btnClone.Location = new Point(156, 234);
            btnClone.Size = new Size(75, 23);
            btnClone.Click += btnClone_Click;
            btnCancel.Text = "Cancel";
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(237, 234);
            btnCancel.Size = new Size(75, 23);
            CancelButton = btnCancel;
            ClientSize = new Size(324, 268);
            Controls.AddRange(new Control[] { nudLow, nudHigh, chkCalls, chkPuts, lstOptions, btnClone, btnCancel });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "RangeCloneForm";
            ResumeLayout(false);
        }
    }
}
