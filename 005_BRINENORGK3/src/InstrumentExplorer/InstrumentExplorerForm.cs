/*
 * Lets the user pick an active adapter, browse its instruments in the explorer control, gather
 * chosen instruments into a list and open them all on Subscribe. Adapter snapshots from the
 * active-adapters subscription replace _activeAdapters, and each change posts PopulateAdaptersList
 * to rebuild the combo box. Choosing an adapter sets the explorer's Adapter. Add, by button or
 * double-click, appends rows that are not already listed. Subscribe opens every row on a
 * background task and closes the form, and closing unsubscribes from adapter changes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using System.Threading.Tasks;

namespace BRINENOR.GK3.InstrumentExplorer
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal partial class InstrumentExplorerForm : BRINENOR.GK3.Forms.Form
    {
        public InstrumentExplorerForm()
        {
            InitializeComponent();

            // Replaces the designer's DisplayMember of "Runtime" so adapters are listed by Name,
            // while the value stays the Runtime.
            cmbAdapter.DisplayMember = "Name";
            cmbAdapter.ValueMember = "Runtime";

            instrumentExplorer.GiveFocus();
            instrumentExplorer.DoubleClicked += InstrumentExplorer_DoubleClick;

            // The lambda copies the view it is given into _activeAdapters. Later changes arrive
            // through ActiveAdapters_CollectionChanged, which does the same copy.
            BRINENOR.CALRAREN.Core.AdapterManager.ActiveAdapters.SubscribeWith((view) =>
            {
                var count = view.Count;
                _activeAdapters = new List<AdapterInfo>(count);
                _activeAdapters.AddRange(view.Cast<AdapterInfo>());

                ControlHelper.Post(this, () => PopulateAdaptersList());
            }, ActiveAdapters_CollectionChanged);
        }

        private void ActiveAdapters_CollectionChanged(object sender, ThreadSafeObservableCollectionChangedEventArgs e)
        {
            var c = e.View.Count;
            // A new list is assigned rather than the old one being cleared, so a list already
            // captured by a pending rebuild is left unchanged.
            _activeAdapters = new List<AdapterInfo>(c);
            _activeAdapters.AddRange(e.View.Cast<AdapterInfo>());

            ControlHelper.Post(this, () => PopulateAdaptersList());
        }

        private List<AdapterInfo> _activeAdapters;

        protected override void CreateHandle()
        {
            base.CreateHandle();

            ControlHelper.Post(this, () => PopulateAdaptersList());
        }

        private void PopulateAdaptersList()
        {
            // The previous choice is kept so it survives the rebuild. For example, with B selected
            // and adapters B and A, the sorted items become A, B and B stays selected; if B
            // disappears, A is chosen.
            var selected = cmbAdapter.SelectedItem;

            cmbAdapter.Items.Clear();
            cmbAdapter.Items.AddRange(_activeAdapters
                .OrderBy((x) => x.Name)
                .Cast<object>().ToArray());

            // When nothing was chosen, or the chosen adapter is gone, the first adapter by name
            // becomes the default. An empty list leaves the selection null.
            if ((selected == null || !cmbAdapter.Items.Contains(selected)) && cmbAdapter.Items.Count > 0)
                selected = cmbAdapter.Items[0];

            cmbAdapter.SelectedItem = selected;

            // If the previous adapter is gone and the new list is empty, SelectedItem stays null
            // and differs from selected, so the handler is called directly.
            if (cmbAdapter.SelectedItem != selected)
            {
                cmbAdapter_SelectedIndexChanged(cmbAdapter, EventArgs.Empty);
            }
        }

        private void cmbAdapter_SelectedIndexChanged(object sender, EventArgs e)
        {
            // With no adapter chosen, the explorer is cleared; otherwise it gets the runtime's
            // adapter.
            if (cmbAdapter.SelectedItem == null)
            {
                instrumentExplorer.Adapter = null;
                return;
            }

            instrumentExplorer.Adapter = (((AdapterInfo)cmbAdapter.SelectedItem)?.Runtime.Adapter);
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            AddSelectedInstruments();
        }

        /// <summary>
        /// Row object for olvSelected, whose columns read Source and Details by aspect name. The
        /// adapter selected at construction supplies the short description format.
        /// </summary>
        private class SelectedInstrument
        {
            public string Source { get; set; }
            private readonly AdapterInfo _adapterInfo;
            private InstrumentExplorerControl.FacetItem[] _facetItems;

            public InstrumentExplorerControl.FacetItem[] FacetItems
            {
                get { return _facetItems; }
                set
                {
                    // Details is computed here from Source, so Source must be set first, as the
                    // initializer in AddSelectedInstruments does.
                    _facetItems = value;
                    if (_facetItems != null)
                        _details = new InstrumentIdentifier(Source, _facetItems.Select((x) => x.Item).ToList())
                            .GetDescription(_adapterInfo.ShortInstrumentDescriptionFormat);
                }
            }

            private string _details;

            public SelectedInstrument(InstrumentExplorerForm owner)
            {
                _adapterInfo = (AdapterInfo)owner.cmbAdapter.SelectedItem;
            }

            public string Details { get { return _details; } }
            /// <summary>
            /// The last facet item's identifier is what AddSelectedInstruments compares to skip
            /// duplicates.
            /// </summary>
            public InstrumentExplorerControl.FacetItem Instrument { get { return _facetItems.Last(); } }
        }
        public void AddSelectedInstruments()
        {
            btnSubscribe.Enabled = true;

            var adapterInfo = (AdapterInfo)cmbAdapter.SelectedItem;
            if (adapterInfo.Runtime == null)
                throw new Exception();

            // Keeps each selected path whose last item's identifier matches no listed row. For
            // example, with X listed and X and Y selected, only Y is added. The query is lazy and
            // runs at the ToArray below, before AddObjects.
            var selected = instrumentExplorer.SelectedItems
                .ToArray()
                .Where(selItem => olvSelected.Objects.Cast<SelectedInstrument>().All((x) => x.Instrument.Item.Identifier != selItem.Last().Item.Identifier))
                .Select((selItem) =>
                {
                    return new SelectedInstrument(this)
                    {
                        Source = adapterInfo.Name,
                        FacetItems = selItem
                    };
                });

            olvSelected.AddObjects(selected.ToArray());

            instrumentExplorer.GiveFocus();
        }

        private void InstrumentExplorer_DoubleClick(object sender, EventArgs e)
        {
            AddSelectedInstruments();
        }

        private void instrumentExplorer_SelectedIdentifiersChanged(object sender, EventArgs e)
        {
            // Add is usable only while the explorer has at least one selection.
            btnAdd.Enabled = (instrumentExplorer.SelectedItemCount != 0);
        }

        private void btnSubscribe_Click(object sender, EventArgs e)
        {
            // For each row, an identifier is rebuilt from Source and the facet items, and the
            // adapter is looked up by that Source name; rows whose adapter is not found are
            // skipped.
            var selection = olvSelected.Objects.Cast<SelectedInstrument>();
            Task.Factory.StartNew(() =>
            {
                AdapterInfo adapterInfo;
                foreach (var instrument in selection)
                {
                    var id = new InstrumentIdentifier(instrument.Source, instrument.FacetItems.Select((x) => x.Item).ToArray());
                    if (Core.AdapterManager.Adapters.TryGetValue(instrument.Source, out adapterInfo))
                        adapterInfo.OpenInstrument(id);
                }
            });

            // The form closes without waiting for the task to finish.
            Close();
        }

        private void InstrumentExplorerForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Stops collection-change callbacks from posting rebuilds to the closed form.
            BRINENOR.CALRAREN.Core.AdapterManager.ActiveAdapters.UnsubscribeWith(ActiveAdapters_CollectionChanged);
            cmbAdapter.Items.Clear();

            instrumentExplorer.DoubleClick -= InstrumentExplorer_DoubleClick;

        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // Only the highlighted rows are removed; with none highlighted, nothing changes.
            if (olvSelected.SelectedObjects.Count > 0)
                olvSelected.RemoveObjects(olvSelected.SelectedObjects);
        }

        private void olvSelected_SelectionChanged(object sender, EventArgs e)
        {
            btnRemove.Enabled = olvSelected.SelectedObjects.Count > 0;
        }
    }
}
