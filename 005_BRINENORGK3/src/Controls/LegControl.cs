using System;
using System.Drawing;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.SpreadBandit;
using Leg = BRINENOR.SpreadBandit.Leg;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// One leg of a spread being defined: its instrument and account, whether it quotes actively,
    /// its pay-up ticks, order and price multipliers and offset volume multiplier. Leg makes the
    /// spread engine's leg from what is entered.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class LegControl : UserControl
    {
        private Label lblInstrument;
        private AccountList cmbAccount;
        private CheckBox chkActiveQuoting;
        private NumericUpDown nudPayUp;
        private NumericUpDown nudOrderMultiplier;
        private NumericUpDown nudPriceMultiplier;
        private NumericUpDown nudOffsetVolume;
        private Button btnRemove;

        public event EventHandler PriceMultiplierChanged;
        public event EventHandler RemoveClicked;

        public LegControl(IInstrument instrument)
        {
            Instrument = instrument;
            InitializeComponent();
            lblInstrument.Text = instrument.ShortDescription;
            cmbAccount.AccountProvider = instrument.AccountProvider;
        }

        public LegControl(Leg leg) : this(leg.Instrument)
        {
            cmbAccount.SelectedAccount = leg.Account;
            chkActiveQuoting.Checked = leg.ActiveQuoting;
            nudPayUp.Value = leg.PayUpIncrements;
            nudOrderMultiplier.Value = leg.OrderMultiplier;
            nudPriceMultiplier.Value = (decimal)leg.PriceMultiplier;
            nudOffsetVolume.Value = leg.OffsetVolumeMultiplier;
        }

        public IInstrument Instrument { get; private set; }

        public bool ActiveQuoting
        {
            get { return chkActiveQuoting.Checked; }
        }

        public int OrderMultiplier
        {
            get { return (int)nudOrderMultiplier.Value; }
        }

        public double PriceMultiplier
        {
            get { return (double)nudPriceMultiplier.Value; }
        }

        /// <summary>A new leg of the spread engine, as entered.</summary>
        public Leg Leg
        {
            get
            {
                return new Leg(Instrument, cmbAccount.SelectedAccount, ActiveQuoting, (int)nudPayUp.Value, OrderMultiplier,
                    PriceMultiplier, (uint)nudOffsetVolume.Value);
            }
        }

        private void InitializeComponent()
        {
            lblInstrument = new Label();
            cmbAccount = new AccountList();
            chkActiveQuoting = new CheckBox();
            nudPayUp = new NumericUpDown();
            nudOrderMultiplier = new NumericUpDown();
            nudPriceMultiplier = new NumericUpDown();
            nudOffsetVolume = new NumericUpDown();
            btnRemove = new Button();
            SuspendLayout();
            lblInstrument.Font = new Font(Font, FontStyle.Bold);
            lblInstrument.Location = new Point(3, 6);
            lblInstrument.Size = new Size(200, 18);
            cmbAccount.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbAccount.Location = new Point(206, 3);
            cmbAccount.Size = new Size(120, 21);
            chkActiveQuoting.Text = "Active quoting";
            chkActiveQuoting.Checked = true;
            chkActiveQuoting.Location = new Point(332, 4);
            chkActiveQuoting.Size = new Size(110, 20);
            btnRemove.Text = "Remove";
            btnRemove.Location = new Point(460, 3);
            btnRemove.Size = new Size(75, 23);
            btnRemove.Click += (sender, e) => RemoveClicked?.Invoke(this, EventArgs.Empty);
            var labels = new[] { "Pay-up ticks", "Order mult.", "Price mult.", "Offset vol. mult." };
            var boxes = new[] { nudPayUp, nudOrderMultiplier, nudPriceMultiplier, nudOffsetVolume };
            for (int i = 0; i < boxes.Length; i++)
            {
                Controls.Add(new Label { Text = labels[i], Location = new Point(3 + i * 134, 33), Size = new Size(70, 18) });
                boxes[i].Location = new Point(73 + i * 134, 30);
                boxes[i].Size = new Size(58, 20);
                boxes[i].Minimum = -1000;
                boxes[i].Maximum = 1000;
            }
            nudOffsetVolume.Minimum = 0;
            nudOrderMultiplier.Value = 1;
            nudPriceMultiplier.DecimalPlaces = 4;
            nudPriceMultiplier.Increment = 0.25m;
            nudPriceMultiplier.Value = 1;
            nudPriceMultiplier.ValueChanged += (sender, e) => PriceMultiplierChanged?.Invoke(this, EventArgs.Empty);
            Controls.AddRange(new Control[] { lblInstrument, cmbAccount, chkActiveQuoting, btnRemove, nudPayUp, nudOrderMultiplier, nudPriceMultiplier, nudOffsetVolume });
            BorderStyle = BorderStyle.FixedSingle;
            Size = new Size(540, 56);
            ResumeLayout(false);
        }
    }
}
