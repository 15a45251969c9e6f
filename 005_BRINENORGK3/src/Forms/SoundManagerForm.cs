using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.GK3.Enumeration;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Sound Manager: a sound for each event (SoundManager.EventSounds), which is played when that
    /// event happens on an instrument of one of the checked adapters.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class SoundManagerForm : Form
    {
        private ListView lvEvents;
        private CheckedListBox clbSources;
        private Button btnSet;
        private Button btnRemove;
        private Button btnClear;
        private Button btnPlay;
        private OpenFileDialog openSoundDialog;

        public SoundManagerForm()
        {
            InitializeComponent();
            foreach (string source in Core.AdapterManager.Adapters.Keys.OrderBy(name => name))
                clbSources.Items.Add(source, Program.SoundManager.IsInstrumentSourceSelected(source));
            clbSources.ItemCheck += clbSources_ItemCheck;
            foreach (GKEvent gkEvent in Enum.GetValues(typeof(GKEvent)))
                lvEvents.Items.Add(new ListViewItem(new[] { gkEvent.ToString(), "" }) { Tag = gkEvent });
            UpdateSounds();
        }

        private GKEvent[] SelectedEvents
        {
            get { return lvEvents.SelectedItems.Cast<ListViewItem>().Select(item => (GKEvent)item.Tag).ToArray(); }
        }

        private void UpdateSounds()
        {
            foreach (ListViewItem item in lvEvents.Items)
            {
                Sound sound;
                item.SubItems[1].Text = Program.SoundManager.EventSounds.TryGetValue((GKEvent)item.Tag, out sound) ? sound.FileName : "";
            }
        }

        private void btnSet_Click(object sender, EventArgs e)
        {
            if (SelectedEvents.Length == 0 || openSoundDialog.ShowDialog(this) != DialogResult.OK) return;
            foreach (GKEvent gkEvent in SelectedEvents)
            {
                Program.SoundManager.RemoveEventSound(gkEvent);
                Program.SoundManager.AddEventSound(gkEvent, Sound.GetInstance(openSoundDialog.FileName));
            }
            UpdateSounds();
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            foreach (GKEvent gkEvent in SelectedEvents)
                Program.SoundManager.RemoveEventSound(gkEvent);
            UpdateSounds();
        }

        private void btnClear_Click(object sender, EventArgs e)
        {
            Program.SoundManager.ClearEventSounds();
            UpdateSounds();
        }

        private void btnPlay_Click(object sender, EventArgs e)
        {
            Sound sound;
            if (SelectedEvents.Length == 0 || !Program.SoundManager.EventSounds.TryGetValue(SelectedEvents[0], out sound)) return;
            try
            {
                sound.Play();
            }
            catch (Exception exception)
            {
                MessageBox.Show(this, exception.Message, Text);
            }
        }

        /// <summary>ItemCheck comes before the check changes, so the new state is taken from the event.</summary>
        private void clbSources_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            Program.SoundManager.ClearSelectedAdapter();
            for (int i = 0; i < clbSources.Items.Count; i++)
            {
                bool isChecked = i == e.Index ? e.NewValue == CheckState.Checked : clbSources.GetItemChecked(i);
                if (isChecked) Program.SoundManager.AddInstrumentSource((string)clbSources.Items[i]);
            }
        }

        private void InitializeComponent()
        {
            lvEvents = new ListView();
            clbSources = new CheckedListBox();
            btnSet = new Button();
            btnRemove = new Button();
            btnClear = new Button();
            btnPlay = new Button();
            openSoundDialog = new OpenFileDialog();
            var lblSources = new Label();
            SuspendLayout();
            lvEvents.Columns.Add("Event", 150);
            lvEvents.Columns.Add("Sound", 170);
            lvEvents.FullRowSelect = true;
            lvEvents.HideSelection = false;
            lvEvents.Location = new Point(12, 12);
            lvEvents.Size = new Size(330, 260);
            lvEvents.View = View.Details;
            lblSources.Location = new Point(354, 12);
            lblSources.Size = new Size(150, 30);
            lblSources.Text = "Sounds for instruments of:";
            clbSources.CheckOnClick = true;
            clbSources.Location = new Point(354, 44);
            clbSources.Size = new Size(150, 228);
            int x = 12;
            foreach (var pair in new[] { Tuple.Create(btnSet, "Set Sound..."), Tuple.Create(btnRemove, "Remove"), Tuple.Create(btnClear, "Clear All"), Tuple.Create(btnPlay, "Play") })
            {
                pair.Item1.Text = pair.Item2;
                pair.Item1.Location = new Point(x, 282);
                pair.Item1.Size = new Size(80, 23);
                x += 86;
            }
            btnSet.Click += btnSet_Click;
            btnRemove.Click += btnRemove_Click;
            btnClear.Click += btnClear_Click;
            btnPlay.Click += btnPlay_Click;
            openSoundDialog.Filter = "Sounds (*.wav)|*.wav|All files (*.*)|*.*";
            ClientSize = new Size(516, 316);
            Controls.AddRange(new Control[] { lvEvents, lblSources, clbSources, btnSet, btnRemove, btnClear, btnPlay });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            Name = "SoundManagerForm";
            Text = "Sound Manager";
            ResumeLayout(false);
        }
    }
}
