/*
 * Shows the items of one instrument facet in a filterable, virtual list and reports the user's
 * selection and double-clicks. Setting Facet subscribes a nested consumer, whose Consume calls
 * append batches of items to a binding list that feeds the list view, and whose Completed call
 * changes the empty-list message when nothing arrived. A filter text box doubles as a placeholder,
 * with its gray designer color marking the placeholder state. Selection changes caused by
 * re-filtering are held back through a counter, so SelectedItemChanged reflects only user-driven
 * changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Drawing;
using System.Windows.Forms;
using BrightIdeasSoftware;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.InstrumentExplorer
{
    /// <summary>
    /// UserControl implementing a filterable list view
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal partial class InstrumentFacetPicker : UserControl
    {
        /// <summary>
        /// Placeholder text taken from the designer's initial value, written back when the filter
        /// box is left empty.
        /// </summary>
        private readonly string _emptyFilterText;
        /// <summary>
        /// The designer's gray color; the Enter handler uses it to tell whether the box still holds
        /// the placeholder.
        /// </summary>
        private readonly Color _emptyFilterColor;
        private InstrumentFacet _facet;
        /// <summary>
        /// Bound as the list view's DataSource, so items added here by the consumer show up in the
        /// view.
        /// </summary>
        private readonly BindingList<InstrumentIdentifier.Facet> _list;

        /// <summary>
        /// Gets or sets the currently displayed facet
        /// </summary>
        public InstrumentFacet Facet
        {
            get { return _facet; }
            set
            {
                // The old facet must stop delivering items before the list is cleared and reused
                // for the new one.
                if (_facet != null)
                    _facet.Unsubscribe(_instrumentFacetConsumer);

                _facet = value;
                if (_facet == null)
                {
                    dlvItems.EmptyListMsg = "";
                    dlvcFacet.Text = "";
                }
                else
                {
                    // Only instrument facets allow several rows to be selected at once.
                    dlvItems.MultiSelect = _facet.IsInstrument;
                    dlvItems.EmptyListMsg = "Waiting on " + _facet.AdapterInfo.Name + " for matching " + _facet.NamePlural.ToLower();
                    dlvcFacet.Text = _facet.Name;

                    // Clearing happens before subscribing, so items delivered by the new
                    // subscription are not wiped.
                    _list.Clear();
                    _facet.Subscribe(_instrumentFacetConsumer);
                }
            }
        }

        /// <summary>
        /// Gets the identifiers of the (possibly multiple) selected items
        /// </summary>
        public IEnumerable<string> SelectedValues
        {
            get{return SelectedItems.Select(x => x.Identifier);}
        }

        /// <summary>
        /// Gets the single selected value in the case where exactly one item is selected,
        /// or null otherwise
        /// </summary>
        public string SelectedValue
        {
            get
            {
                // With zero or several rows selected there is no single value, so null is
                // returned.
                if (SelectedItemCount != 1)
                    return null;

                return SelectedValues.First();
            }
        }

        /// <summary>
        /// Gets the (possible multiple) selected values
        /// </summary>
        public IEnumerable<InstrumentIdentifier.Facet> SelectedItems
        {
            get { return dlvItems.SelectedObjects.Cast<InstrumentIdentifier.Facet>(); }
        }

        /// <summary>
        /// Gets the single selected item in the case where exactly one item is selected,
        /// or null otherwise
        /// </summary>
        public InstrumentIdentifier.Facet? SelectedItem
        {
            get
            {
                if (SelectedItemCount != 1)
                    return null;

                return SelectedItems.First();
            }
        }

        /// <summary>
        /// Gets the number of selected items
        /// </summary>
        public int SelectedItemCount
        {
            get { return dlvItems.SelectedObjects.Count; }
        }

        public bool IsInstrument
        {
            get{return Facet.IsInstrument;}
        }

        /// <summary>
        /// The empty delegate lets the event be raised without a null check.
        /// </summary>
        public event EventHandler SelectedItemChanged = delegate{};

        /// <summary>
        /// Constructs this instance
        /// </summary>
        public InstrumentFacetPicker()
        {
            InitializeComponent();
            Disposed += InstrumentFacetPicker_Disposed;
            _emptyFilterText = txtFilter.Text;
            _emptyFilterColor = txtFilter.ForeColor;
            _list = new BindingList<InstrumentIdentifier.Facet>();
            dlvItems.DataSource = _list;

            // Created after _list exists, because its callbacks write into _owner._list.
            _instrumentFacetConsumer = new InstrumentFacetConsumer(this);
        }

        /// <summary>
        /// Unsubscribes from the facet on disposing
        /// </summary>
        public void InstrumentFacetPicker_Disposed(object sender, EventArgs e)
        {
            // Going through the Facet setter unsubscribes the consumer from the current facet on
            // disposal.
            Facet = null;
        }

        #region Filtering

        private void txtFilter_Enter(object sender, EventArgs e)
        {
            // Only a box still showing the placeholder color is cleared; real filter text typed
            // earlier stays.
            if (txtFilter.ForeColor != _emptyFilterColor)
                return;

            txtFilter.ForeColor = Color.Black;

            // The handler is detached so that blanking the placeholder does not apply an empty
            // filter.
            txtFilter.TextChanged -= txtFilter_TextChanged;
            txtFilter.Text = "";
            txtFilter.TextChanged += txtFilter_TextChanged;
        }

        private void txtFilter_Leave(object sender, EventArgs e)
        {
            // A box left with text keeps it; only an empty box gets the placeholder back.
            if (txtFilter.Text.Length != 0)
                return;
            txtFilter.ForeColor = _emptyFilterColor;

            txtFilter.TextChanged -= txtFilter_TextChanged;
            txtFilter.Text = _emptyFilterText;
            txtFilter.TextChanged += txtFilter_TextChanged;
        }

        private void txtFilter_TextChanged(object sender, EventArgs e)
        {
            // Saved before filtering because changing the model filter can alter the view's
            // selection.
            var selectedIdentifiers = dlvItems.SelectedObjects;
            // One SelectionChanged is marked to be swallowed, so restoring the selection does not
            // reach SelectedItemChanged.
            if (selectedIdentifiers.Count > 0)
                ignoreSelectionChanged++;

            // Matches rows containing the typed text; with the placeholder restored, the filter is
            // "[Filter]" text itself only if TextChanged fires, which the detached handler
            // prevents.
            dlvItems.ModelFilter = TextMatchFilter.Contains(dlvItems, txtFilter.Text);

            if (selectedIdentifiers.Count > 0)
                dlvItems.SelectedObjects = selectedIdentifiers;
        }

        #endregion

        /// <summary>
        /// Count of pending SelectionChanged events to ignore; each ignored event decrements it by
        /// one.
        /// </summary>
        private int ignoreSelectionChanged;
        private readonly InstrumentFacetConsumer _instrumentFacetConsumer;

        private void dlvItems_SelectionChanged(object sender, EventArgs e)
        {
            if (ignoreSelectionChanged > 0)
            {
                ignoreSelectionChanged--;
                return;
            }
            SelectedItemChanged(this,EventArgs.Empty);
        }

        public void GiveFocus()
        {
            dlvItems.Focus();
        }

        private class InstrumentFacetConsumer : MarshalByRefObject, IInstrumentFacetConsumer
        {
            public InstrumentFacetPicker _owner;
            public InstrumentFacetConsumer(InstrumentFacetPicker owner)
            {
                _owner = owner;
            }

            public void Consume(InstrumentFacet facet, IEnumerable<InstrumentIdentifier.Facet> items)
            {
                // Materialized once so the count and the later loop inside the delegate use the
                // same items.
                var itemList = items.ToList();
                int itemCount = itemList.Count;
                if (itemCount == 0)
                    return;

                SynchroneInvokeHelper.PostOrExecute(_owner, () =>
                    {
                        // For a batch of, say, 50 items, change notifications are switched off and
                        // one ResetBindings replaces 50 separate list-changed events; a single
                        // item is added with normal notification.
                        bool addingMultiple = itemCount > 1 ;
                        if (addingMultiple)
                            _owner._list.RaiseListChangedEvents = false;
                        foreach (var item in itemList)
                            _owner._list.Add(item);

                        if (addingMultiple)
                        {
                            _owner._list.RaiseListChangedEvents = true;
                            _owner._list.ResetBindings();                            
                        }
                        // Clears any selection after each batch arrives.
                        _owner.dlvItems.SelectedIndex = -1;

                    });
            }

            public void Completed(InstrumentFacet facet)
            {
                // If no batch reached the list, the "Waiting on" message is replaced so the user
                // sees the query ended empty.
                if(_owner._list.Count == 0)
                    _owner.dlvItems.EmptyListMsg = "No items available";
            }
        }

        private void dlvItems_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            DoubleClicked(this, EventArgs.Empty);
        }

        public event EventHandler DoubleClicked = delegate { };
    }
}
