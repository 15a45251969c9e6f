using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.InstrumentExplorer
{
   [System.Security.SuppressUnmanagedCodeSecurity]internal partial class InstrumentExplorerControl: UserControl 
   {
      private IAdapter _adapter;
      /// <summary>
      /// Assign to this property to access the data in a Gatekeeper database.
      /// </summary>
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]public IAdapter Adapter
      {
         get {
            return _adapter;
         }
         set {
            _adapter = value;
            // Any new adapter, including null, discards all levels and selections. Null leaves no
            // tabs.
            RebuildFacetPickers();
         }
      }

      /// <summary>
      /// Provides access to the selected item, its parent item and each superparent, in that order. Note that no superparent
      /// occurs before its subparent(s).
      /// </summary>
      public IEnumerable<FacetItem[]> SelectedItems
      {
         get {
            InstrumentFacetPicker last = LastFacetPicker;
            // The selection counts only once the deepest level is an instrument level; otherwise
            // it is empty.
            if (!last.IsInstrument)
               return Enumerable.Repeat<FacetItem[]>(null, 0);

            // Every picker except the last must have a selected item, or reading Value throws.
            IEnumerable<FacetItem> facetItems = tcFacets.TabPages.     //TabControl.TabPageCollection
               Cast<TabPage>().                                        //IEnumerable<TabPage>
               Select(tabPage => new {                                 //IEnumerable<{TabPage tabPage, InstrumentFacetPicker ifp}>
                  tabPage,                                             //
                  ifp = tabPage.Controls.OfType<InstrumentFacetPicker>().Single()
               }).Select(a => new FacetItem {                          //IEnumerable<FacetItem>
                  Facet = a.ifp.Facet,                                 //
                  Item = a.ifp.SelectedItem.Value                      //
               }).Take(tcFacets.TabCount - 1);                         //

            // The trailing null reserves the last slot for the instrument. With 3 tabs, slots 0
            // and 1 hold the first two pickers' selections and slot 2 is rewritten per instrument.
            FacetItem[] fixedItems = facetItems.ConcatSingle(null)     //FacetItem[]
               .ToArray(tcFacets.TabCount);                            //

            // Leave room to fill in the last facetItem for each selected instrument.              
            int i = fixedItems.Length - 1;

            var result = new List<FacetItem[]>(last.SelectedItemCount);
            foreach (var instrumentFacet in last.SelectedItems) {
               fixedItems[i] = new FacetItem {
                  Facet = last.Facet,
                  Item = instrumentFacet
               };
               // Each result entry needs its own array, because fixedItems is overwritten on the
               // next pass.
               result.Add(ArrayHelper.Copy(fixedItems));
            }
            return result;
         }
      }

      /// <summary>
      /// Provides access to the concatenated value of all the selected items. Typically used to populate a button's text.
      /// </summary>
      public IEnumerable<string> SelectedValues
      {
         get {
            InstrumentFacetPicker last = LastFacetPicker;
            return last.IsInstrument
               ? last.SelectedValues
               : new string[0];
         }
      }

      /// <summary>
      /// Provides access to the number of selected instruments.
      /// </summary>
      public int SelectedItemCount
      {
         get {
            InstrumentFacetPicker last = LastFacetPicker;
            return !last.IsInstrument ? 0 : last.SelectedItemCount;
         }
      }

      /// <summary>
      /// Requires at least one tab. With none, the index is -1 and the lookup throws.
      /// </summary>
      private InstrumentFacetPicker LastFacetPicker
      {
         get
         {
            return tcFacets.TabPages[tcFacets.TabPages.Count - 1].Controls.OfType<InstrumentFacetPicker>().Single();
         }
      }

      public sealed class FacetItem
      {
         public InstrumentFacet Facet;
         public InstrumentIdentifier.Facet Item;
      }

      /// <summary>
      /// Invoked when the user has selected at least one instrument from the control and the selection has changed.
      /// </summary>
      public event EventHandler SelectedIdentifiersChanged
      {
         add {
            // Lock-free add: if another thread swaps the field between the read and
            // CompareExchange, the loop rereads and retries. Starting from an empty delegate keeps
            // the field non-null, so it can be invoked without a null check.
            for (EventHandler prevHandler = _selectedIdentifiersChanged, newHandler = prevHandler + value;
               Interlocked.CompareExchange(ref _selectedIdentifiersChanged, newHandler, prevHandler) != prevHandler;
               newHandler = (prevHandler = _selectedIdentifiersChanged) + value);
         }
         remove {
            for (EventHandler prevHandler = _selectedIdentifiersChanged, newHandler = prevHandler - value;
               Interlocked.CompareExchange(ref _selectedIdentifiersChanged, newHandler, prevHandler) != prevHandler;
               newHandler = (prevHandler = _selectedIdentifiersChanged) - value);
         }
      }

      /// <summary>
      /// A safe delegate on which to invoke the SelectedIdentifiersChanged event.
      /// </summary>
      private EventHandler _selectedIdentifiersChanged = delegate {};
      private EventHandler DoubleClickedSafe = delegate { };

      public InstrumentExplorerControl()
      {
         InitializeComponent();
      }

      private void InstrumentSubscriber_Load(object sender, EventArgs e)
      {
         // Only at design time: the tabs are hidden and replaced by a caption label.
         if (!DesignMode) return;

         tcFacets.Visible = false;
         Controls.Add(new Label  {
            Text = "Instrument Explorer Control",
            Dock = DockStyle.Fill,
            TextAlign = ContentAlignment.MiddleCenter,
            Font = new Font(FontFamily.GenericMonospace, 16f, FontStyle.Bold)
         });
      }

      private void RebuildFacetPickers()
      {
         tcFacets.TabPages.Clear();
         if (_adapter == null) return;

         // The default identifier asks the adapter for the top-level facet.
         AddTabPage(default(InstrumentIdentifier));
      }

      /// <remarks>
      /// Keep this since its the default event handler used for the event subscription in AddTabPage(), below.
      /// </remarks>
      private void ifp_SelectedItemChanged(object sender, EventArgs e)
      {
         var source = (InstrumentFacetPicker) sender;
         int i = tcFacets.TabPages.IndexOf((TabPage) source.Parent);

         if (source.IsInstrument) {
            _selectedIdentifiersChanged(this, EventArgs.Empty);
         }
         else { //check for required removal of some, possibly all subsequent tabs (pages holding items in the explorer) 
            // Remove from the end so the lower indices stay valid; this drops every level below
            // the changed one.
            for (int j = tcFacets.TabPages.Count - 1; j > i; j--)
               tcFacets.TabPages.RemoveAt(j);

            //Add a new tab for the next facet below the selected item.
            var itemizedFacets = tcFacets.TabPages               // TabControl.TabPageCollection
               .Cast<TabPage>()                                  // IEnumerable<TabPage>
               .Select(tabPage => tabPage.Controls               // Control.ControlCollection
                  .OfType<InstrumentFacetPicker>()               // IEnumerable<InstrumentFacetPicker>: single element
                  .Single().SelectedItem.Value);                 // IEnumerable<InstrumentIdentifier.Facet>
            // Nullable.Value, Single and Last all throw InvalidOperationException. On a throw, the
            // trailing tabs stay removed and no new tab is added.
            try {
               var identFacets = itemizedFacets.ToArray();
               // This must run before AddTabPage, which adds and selects a new tab and so changes
               // what LastFacetPicker and SelectedTab return.
               tcFacets.SelectedTab.Text = string.Format(
                  "{0}: {1}", LastFacetPicker.Facet.Name, identFacets.Last().Text);

               // The new identifier is the path of selected items from the first tab through this
               // one.
               AddTabPage(new InstrumentIdentifier(_adapter.Info.Name, identFacets));
            }
            catch (InvalidOperationException){}
         }
      }

      private void AddTabPage(InstrumentIdentifier basis)
      {
         // A null facet means there is no deeper level, so no tab is added.
         InstrumentFacet newIfpFacet = _adapter.GetInstrumentFacet(basis);
         if (newIfpFacet == null) return;

         var newTabPage = new TabPage { Text = newIfpFacet.IsInstrument ? newIfpFacet.NamePlural : newIfpFacet.Name };
         var newIfp = new InstrumentFacetPicker { Dock = DockStyle.Fill, Tag = newIfpFacet, Facet = newIfpFacet };

         newIfp.SelectedItemChanged += ifp_SelectedItemChanged;
         newIfp.DoubleClicked += InstrumentFacetPicker_DoubleClick;
         newTabPage.Controls.Add(newIfp);
         tcFacets.TabPages.Add(newTabPage);
         // Selecting the tab raises SelectedIndexChanged, which already focuses the picker;
         // GiveFocus also covers the case where the index did not change.
         tcFacets.SelectTab(newTabPage);
         GiveFocus();
      }

      /// <remarks>
      /// The DoubleClicked event is only relayed when the last InstrumentFacetPicker is double-clicked.
      /// </remarks>
      private void InstrumentFacetPicker_DoubleClick(object sender, EventArgs e)
      {
         // Only the last tab holds the deepest level, so double-clicks on earlier levels are
         // ignored.
         if (tcFacets.SelectedTab == tcFacets.TabPages[tcFacets.TabCount - 1])
            DoubleClickedSafe(this, EventArgs.Empty);
      }

      public event EventHandler DoubleClicked
      {
         add
         {
            // Same lock-free retry loop as SelectedIdentifiersChanged, applied to
            // DoubleClickedSafe.
            for (EventHandler prevHandler = DoubleClickedSafe, newHandler = prevHandler + value;
                 Interlocked.CompareExchange(ref DoubleClickedSafe, newHandler, prevHandler) != prevHandler;
                 newHandler = (prevHandler = DoubleClickedSafe) + value) ;
         }
         remove
         {
            for (EventHandler prevHandler = DoubleClickedSafe, newHandler = prevHandler - value;
                 Interlocked.CompareExchange(ref DoubleClickedSafe, newHandler, prevHandler) != prevHandler;
                 newHandler = (prevHandler = DoubleClickedSafe) - value) ;
         }
      }

      private void tcFacets_SelectedIndexChanged(object sender, EventArgs e)
      {
         // There are no tabs while no adapter is set or right after a rebuild.
         if (tcFacets.TabCount == 0) return;
         tcFacets.SelectedTab.Controls.OfType<InstrumentFacetPicker>().Single().Focus();
      }

      public void GiveFocus()
      {
         if (tcFacets.TabCount == 0) return;
         tcFacets.SelectedTab.Controls.OfType<InstrumentFacetPicker>().Single().Focus();
      }
   }
}
