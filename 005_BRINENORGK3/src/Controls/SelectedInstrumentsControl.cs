/*
 * Shows an instrument list's primary instrument and its references as InstrumentPair rows, each
 * with an index. The rows live in a BindingList bound to the grid, and CurrentIndex is the index
 * the next added pair gets. Row 0 is the primary slot: SetPrimary replaces it, and
 * FixReferenceIndexes renumbers only the rows after it.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Controls
{
    [SuppressUnmanagedCodeSecurity]
    public partial class SelectedInstrumentsControl : UserControl
    {
        /// <summary>
        /// Counts the pairs added; a primary with two references gives pairs indexed 0, 1 and 2 and
        /// leaves this at 3.
        /// </summary>
        public int CurrentIndex;

        private readonly BindingList<InstrumentPair> _instrumentPairs;

        private InstrumentList _instrumentList;

        public IInstrument PrimaryInstrument { get; private set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public InstrumentList InstrumentList
        {
            get { return _instrumentList; }
            set
            {
                // Assigning the same list again does nothing.
                if (_instrumentList == value) return;

                // Leaving a list clears the rows, resets the counter and stops listening to that
                // list's references.
                if (_instrumentList != null)
                {
                    _instrumentPairs.Clear();
                    CurrentIndex = 0;
                    _instrumentList.References.CollectionChanged -= InstrumentList_CollectionChanged;
                }

                _instrumentList = value;

                if (_instrumentList != null)
                {
                    // Without a primary, the first reference takes index 0.
                    if (_instrumentList.Primary != null)
                    {
                        _instrumentPairs.Add(new InstrumentPair(_instrumentList.Primary, CurrentIndex));
                        CurrentIndex++;
                    }

                    foreach (IInstrument reference in _instrumentList.References)
                    {
                        _instrumentPairs.Add(new InstrumentPair(reference, CurrentIndex));
                        CurrentIndex++;
                    }


                    // Only changes to References are watched; a change of Primary is not picked up
                    // here.
                    _instrumentList.References.CollectionChanged += InstrumentList_CollectionChanged;
                }
            }
        }

        public IInstrument SelectedInstrument { get; private set; }

        public SelectedInstrumentsControl()
        {
            InitializeComponent();
            _instrumentPairs = new BindingList<InstrumentPair>();
            // Replaces the design-time type source with the live list, so grid rows follow every
            // list change.
            instrumentPairBindingSource.DataSource = _instrumentPairs;
        }

        private void InstrumentList_CollectionChanged(object sender,
            NotifyCollectionChangedEventArgs e)
        {
            // There are basically five events defined in the EventArgs
            //   Add / Remove / Move / Replace / Reset
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    break;
                case NotifyCollectionChangedAction.Remove:
                    break;
                // Only a move renumbers the rows; the other actions leave the rows unchanged.
                case NotifyCollectionChangedAction.Move:
                    FixReferenceIndexes();
                    break;
                case NotifyCollectionChangedAction.Replace:
                    break;
                case NotifyCollectionChangedAction.Reset:
                    break;
            }
        }

        public void FixReferenceIndexes()
        {
            // Starts at 1 so the primary row keeps its index; each later row takes its position,
            // so indexes 0, 5, 7 become 0, 1, 2.
            for (int i = 1; i < _instrumentPairs.Count; i++)
                _instrumentPairs[i].Index = i;
        }

        private void dgvInstruments_SelectionChanged(object sender, EventArgs e)
        {
            // With full-row selection, the first selected row's bound pair supplies the
            // instrument; an empty selection gives null.
            SelectedInstrument = dgvInstruments.SelectedRows.Count > 0
                ? ((InstrumentPair)dgvInstruments.SelectedRows[0].DataBoundItem).Instrument
                : null;
        }

        public void RemoveSelected(IInstrument instrument)
        {
            // The match is by reference. After the removal the counter is decremented and the
            // later rows are renumbered.
            InstrumentPair removePair =
                _instrumentPairs.FirstOrDefault(x => x.Instrument == instrument);

            _instrumentPairs.Remove(removePair);
            CurrentIndex--;
            FixReferenceIndexes();
        }

        public void AddSelected(IInstrument instrument)
        {
            _instrumentPairs.Add(new InstrumentPair(instrument, CurrentIndex));
            CurrentIndex++;
            FixReferenceIndexes();
        }

        public void SetPrimary(IInstrument instrument)
        {
            // An empty grid gets the instrument as its first row; otherwise row 0 is replaced by a
            // new pair with index 0.
            if (_instrumentPairs.Count == 0)
            {
                _instrumentPairs.Add(new InstrumentPair(instrument, CurrentIndex));
                CurrentIndex++;
            }
            else
                _instrumentPairs[0] = new InstrumentPair(instrument, 0);
        }
    }
}
