using BRINENOR.GK3.Controls;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Leasing;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
// ReSharper disable RedundantDelegateCreation

namespace BRINENOR.GK3.Forms
{
    internal sealed class InstrumentManagerForm : Form
    {
        /// <summary>
        /// The singleton instance of the <see cref="InstrumentManagerForm"/>.
        /// </summary>
        private static InstrumentManagerForm s_instance;
        
        /// <summary>
        /// This collection stores the instrument match objects that are 
        /// bound to the data-grid. These matches represent the 
        /// pre-discovered options that had their underlying attempted
        /// to be determined, but were unable to do so automatically.
        /// </summary>
        private readonly SortableBindingList<InstrumentMatch> _matches = new SortableBindingList<InstrumentMatch>();
        
        /// <summary>
        /// This collection stores the option instrumented that are bound
        /// to the datagrid. These options represent pre-discovered options
        /// that <b>do not</b> have their underlying attempted to be automatically
        /// discovered, or any pre-discovered options that cannot possibly
        /// have their underlying discovered.
        /// </summary>
        private readonly SortableBindingList<OptionInstrument> _options = new SortableBindingList<OptionInstrument>();
        
        /// <summary>
        /// This weak table tracks the relation of waiting option instruments to
        /// their UI item representation, so even if an option instrument
        /// goes out of the detached discovery cache, the program can still receive
        /// the event, since the object will still be alive in the table.
        /// </summary>
        /// <remarks>
        /// This also means we invoke the 'Remove' method as soon as the UI item is disposed off, since
        /// the object is no longer relevant to the form.
        /// </remarks>
        private readonly ConditionalWeakTable<IInstrumentGreek, object> _optionToUIItem = new ConditionalWeakTable<IInstrumentGreek, object>();

        /// <summary>
        /// Only one window exists at a time. A second Open just brings the existing one to the
        /// front.
        /// </summary>
        public static void Open()
        {
            if (s_instance != null)
            {
                s_instance.Activate();
                return;
            }
            
            s_instance = new InstrumentManagerForm();
            // Clearing the field on close lets the next Open build a fresh window.
            s_instance.FormClosed += (s, e) => s_instance = null;
            s_instance.Show();
        }

        private InstrumentManagerForm()
        {
            InitializeComponent();

            IInstrument[] instruments = null;

            // Populate the option lists with the current set of instruments, then subscribe for further events.
            // (Do note the method references to the event handlers, which are already bound instance methods,
            // allow for the events to be unsubscribed later on).
            Program.Instruments.SubscribeWith(view =>
            {
                this.AddOptions(view);
                instruments = new IInstrument[view.Count];
                view.CopyTo(instruments, 0);
            }, this.Instruments_CollectionChanged);

            instrumentMatchBindingSource.DataSource = _matches;
            optionInstrumentBindingSource.DataSource = _options;
            instrumentPicker.OptionInstrumentsGainsboroed = true;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Dispose of components.
                if (components != null)
                    components.Dispose();

                // Dispose of any outstanding leases on references.
                if (_matches != null)
                {
                    // The grid is detached from the list before the items are disposed. This keeps
                    // the grid from reading rows whose leases have already been freed. (Mono's grid
                    // lets go of its rows first, or it moves its current row in the emptied list.)
                    dgvMatches.DataSource = null;
                    instrumentMatchBindingSource.DataSource = null;

                    // Each option's discovery handler is removed before its lease is released.
                    // Otherwise instruments that outlive the form would keep calling back into it.
                    foreach (InstrumentMatch match in _matches)
                    {
                        IInstrumentGreek instr = match.Option;
                        if (instr != null)
                            instr.DiscoveryStateChanged -= this.Option_DiscoveryStateChanged;

                        match.Dispose();
                    }
                    _matches.Clear();
                }
                
                if (_options != null)
                {
                    dgvOptions.DataSource = null;
                    optionInstrumentBindingSource.DataSource = null;
                    foreach (OptionInstrument op in _options)
                    {
                        IInstrumentGreek instr = op.Instrument;
                        if (instr != null)
                            instr.DiscoveryStateChanged -= this.Option_DiscoveryStateChanged;

                        op.Dispose();
                    }
                    _options.Clear();
                }

                // The collection subscription is dropped last, once every row has been torn down.
                Program.Instruments.UnsubscribeWith(this.Instruments_CollectionChanged);
             }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This event handler and its corresponding helper methods underpin
        /// the 'add options' and 'remove options' functionality. Whenever
        /// we detect a new option instrument, or even a remove from the collection
        /// we need to check if that instrument is relevant to the program
        /// and handle it. Also (when adding), we must attach our collection
        /// to listen for when the option discovers it's underlying future.
        /// </summary>
        private void Instruments_CollectionChanged(object sender, ThreadSafeObservableCollectionChangedEventArgs e)
        {
            // Changes to the bound lists are made inside Post, not directly in the collection
            // handler.
            this.Post(() =>
            {
                switch (e.Action)
                {
                    case NotifyCollectionChangedAction.Add:
                        this.AddOptions(e.NewItems);
                        this.CheckForMatches();
                        break;
                    case NotifyCollectionChangedAction.Remove:
                        // Any removal from the instrument collection removes the affected rows
                        // from the form.
                        this.RemoveOptions(e.OldItems);
                        break;
                }
            });
        }

        private void Option_DiscoveryStateChanged(object sender, EventArgs e)
        {
            this.Post(this.CheckForMatches);
        }

        /// <summary>
        /// When triggered, this method will check for any viable instrument
        /// matches to display to the user. This method will move those matches
        /// to the appropriate spot in the UI and remove them from the options list.
        /// </summary>
        private void CheckForMatches()
        {
            // The loop walks a snapshot because _options is modified inside it. Enumerating the
            // bound list directly while removing from it would throw.
            foreach (OptionInstrument waitingOption in _options.ToList())
            {
                IInstrumentGreek option = waitingOption.Instrument;

                // This should never be null, as we dispose of the option when it's gone from the collection.
                if (option == null) 
                    continue;

                IInstrument future = option.Underlying;
                if (future != null)
                {
                    // We have found an option's underlying! Update the containers.
                    var item = new InstrumentMatch(option, future);
                    // ConditionalWeakTable.Add throws ArgumentException when the key already
                    // exists. The old entry must be removed before the new UI item is registered.
                    _optionToUIItem.Remove(option);
                    _optionToUIItem.Add(option, item);

                    _matches.Add(item);
                    _options.Remove(waitingOption);

                    // Dispose of the option since we (presumably) don't need it anymore.
                    waitingOption.Dispose();
                }
            }

            // The window closes as soon as nothing is left waiting. This check only runs on an Add
            // or on a discovery change, so a window opened with no waiting options stays open
            // until one of those events arrives.
            if (_options.Count == 0)
                this.Close();
        }

        /// <summary>
        /// Attempt to 'Add' all relevant instrument items. Any that have the underlying located
        /// on addition will be sent to the relevant container ('InstrumentMatch'), and the others, still unmatched to
        /// be placed into the waiting options container. 
        /// </summary>
        /// <param name="items"></param>
        private void AddOptions(IEnumerable items)
        {
            // Only instruments of type Option are taken; everything else in the collection is
            // skipped.
            foreach (IInstrumentGreek instr in items.OfType<IInstrumentGreek>().Where(x => x.Type == InstrumentType.Option))
                this.AddOption(instr);
        }

        /// <summary>
        /// Add the given options instrument to either the collection of found matches,
        /// or wait matches, depending on whether the underlying has be found or not.
        /// </summary>
        /// <param name="grInst">The instrument to add as a natch or waiting entry.</param>
        private void AddOption(IInstrumentGreek grInst)
        {
            // An option whose underlying is already known goes straight to the matches list; the
            // rest wait.
            if (grInst.Underlying == null)
            {
                var wait = new OptionInstrument(grInst);
                // This is a plain Add with no prior Remove. If the same instrument is added a
                // second time, the table throws here.
                _optionToUIItem.Add(grInst, wait);
                _options.Add(wait);
            }
            else
            {
                var match = new InstrumentMatch(grInst, grInst.Underlying);
                _optionToUIItem.Add(grInst, match);
                _matches.Add(match);
            }

            // Some instruments may already be discovered.
            grInst.DiscoveryStateChanged += Option_DiscoveryStateChanged;
        }

        /// <summary>
        /// Invokes <see cref="RemoveOption(IInstrumentGreek)"/> for all items.
        /// </summary>
        private void RemoveOptions(ICollection items) 
        {
            // The same Option filter as AddOptions applies, so only registered kinds are looked
            // up.
            foreach (IInstrumentGreek instr in items.OfType<IInstrumentGreek>().Where(x => x.Type == InstrumentType.Option))
                this.RemoveOption(instr);
        }

        /// <summary>
        /// Remove the given option instrument from the UI.
        /// </summary>
        /// <param name="grInst">The instrument to remove.</param>
        private void RemoveOption(IInstrumentGreek grInst)
        {
            // An instrument the form never registered is ignored.
            object item;
            if (!_optionToUIItem.TryGetValue(grInst, out item))
                return;

            // Try the known types:
            var option = item as OptionInstrument;
            if (option != null)
            {
                this.RemoveOption(option);
            }
            else
            {
                var match = item as InstrumentMatch;
                if (match != null)
                    this.RemoveOption(match);
                else
                    // Unknown type, just remove the event handlers, the item should have already been disposed.
                    grInst.DiscoveryStateChanged -= this.Option_DiscoveryStateChanged;
            }

            // The table entry is dropped only after the item has been removed and disposed.
            _optionToUIItem.Remove(grInst);
        }

        /// <summary>
        /// Remove the given option instrument (waiting for the underlying) from UI.
        /// </summary>
        /// <param name="item">The option instrument to remove.</param>
        private void RemoveOption(OptionInstrument item)
        {
            IInstrumentGreek instr = item.Instrument;
            if (instr != null)
                instr.DiscoveryStateChanged -= this.Option_DiscoveryStateChanged;

            _options.Remove(item);
            item.Dispose();
        }

        /// <summary>
        /// Remove the matched instrument from the UI.
        /// </summary>
        /// <param name="item">The instrument match item to remove.</param>
        private void RemoveOption(InstrumentMatch item)
        {
            IInstrumentGreek instr = item.Option;
            if (instr != null)
                instr.DiscoveryStateChanged -= this.Option_DiscoveryStateChanged;

            _matches.Remove(item);
            item.Dispose();
        }

        /// <summary>
        /// Gets and sets the option instruments selected in the UI.
        /// </summary>
        private ICollection<OptionInstrument> SelectedOptions
        {
            get { return _selectedOptions; }
            set
            {
                // Null is rejected; "nothing selected" is represented by an empty array. Setting
                // the value also drives btnMatch.Enabled, so it is enabled only when at least one
                // option is selected.
                if (value == null) throw new ArgumentNullException(nameof(value));
                _selectedOptions = value;
                btnMatch.Enabled = (_selectedOptions.Count != 0);
            }
        }
        
        /// <summary>
        /// Gets and sets the matched instrument selected in the UI.
        /// </summary>
        private InstrumentMatch SelectedInstrumentMatch
        {
            get { return _selectedInstrumentMatch; }
            set
            {
                _selectedInstrumentMatch = value;
                // The unmatch button is enabled only while a match is selected.
                btnUnmatch.Enabled = (_selectedInstrumentMatch != null);
            }
        }

        private ICollection<OptionInstrument> _selectedOptions = new OptionInstrument[0];
        private InstrumentMatch _selectedInstrumentMatch;

        private void btnMatch_Click(object sender, EventArgs e)
        {
            // Store the currently selected options.
            var selectedOptions = _selectedOptions;
            if (instrumentPicker.SelectedInstrument == null || selectedOptions.Count == 0)
                // Don't do anything if there is nothing selected, regardless of the source.
                return;

            // The picker's selection is cast to the concrete Instrument type. A different
            // IInstrument implementation would throw InvalidCastException here.
            var selectedInstrument = (Instrument) instrumentPicker.SelectedInstrument;
            if (selectedInstrument.Type != InstrumentType.Future)
            {
                MessageBox.Show(this, "You must select a future as the underlying instrument", "Invalid Instrument Selected", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            // The selection is reset first, which disables the match button. The iteration uses
            // the local copy taken above, so the reset does not affect it.
            SelectedOptions = new OptionInstrument[0];
            foreach (OptionInstrument op in selectedOptions)
            {
                IInstrumentGreek option = op.Instrument;
                InstrumentMatch newMatch = new InstrumentMatch(option, selectedInstrument);

                _optionToUIItem.Remove(option);
                _optionToUIItem.Add(option, newMatch);

                _matches.Add(newMatch);
                _options.Remove(op);
            }

            // The waiting rows are disposed only after every one of them has been moved into
            // _matches. Each row's lease is released only after its match has taken its own.
            foreach (OptionInstrument selectedOption in selectedOptions)
                selectedOption.Dispose();

            // dgvOptions_SelectionChanged ignores an empty selection, so an empty one has to be
            // applied here by hand.
            if (dgvOptions.SelectedRows.Count == 0)
                SelectedOptions = new OptionInstrument[0];
        }

        private void dgvOptions_SelectionChanged(object sender, EventArgs e)
        {
            // An empty selection is ignored, which leaves the previous selection and the button
            // state as they were.
            if (dgvOptions.SelectedRows.Count == 0)
                return;

            SelectedOptions = dgvOptions.SelectedRows.Cast<DataGridViewRow>().Select(row => (OptionInstrument) row.DataBoundItem).ToList();
        }

        private void dgvMatches_SelectionChanged(object sender, EventArgs e)
        {
            // An empty match selection is ignored here; btnUnmatch clears the stored match itself.
            if (dgvMatches.SelectedRows.Count == 0)
                return;

            SelectedInstrumentMatch = (InstrumentMatch)dgvMatches.SelectedRows[0].DataBoundItem;
        }

        private void btnUnmatch_Click(object sender, EventArgs e)
        {
            InstrumentMatch selectedInstrMatch = _selectedInstrumentMatch;
            if (selectedInstrMatch == null)
                return;

            // The selection is cleared before the match is undone, so a second click cannot act on
            // the same match.
            SelectedInstrumentMatch = null;

            IInstrumentGreek option = selectedInstrMatch.Option;
            var wait = new OptionInstrument(option);
            
            _optionToUIItem.Remove(option);
            _optionToUIItem.Add(option, wait);
            
            _options.Add(wait);
            _matches.Remove(selectedInstrMatch);

            selectedInstrMatch.Dispose();
            // Underlying is cleared only after the match is disposed. It was the match constructor
            // that set it, so an unmatched option goes back to having no underlying and can be
            // paired again.
            option.Underlying = null;

            if (dgvMatches.SelectedRows.Count == 0)
                SelectedInstrumentMatch = null;
        }

        public sealed class InstrumentMatch : IReferenceLessee, IDisposable
        {
            private readonly LeasedReference<IInstrumentGreek> _optionLease;
            private readonly LeasedReference<IInstrument> _futureLease;

            public IInstrumentGreek Option
            {
                get { return _optionLease.Reference; }
            }

            public IInstrument Future
            {
                get { return _futureLease.Reference; }
            }
            
            public string OptionDescription { get; private set; }

            public string FutureDescription { get; private set; }

            public InstrumentMatch(IInstrumentGreek option, IInstrument future)
            {
                // Types are checked before any lease is taken, so a rejected pair leaves no lease
                // behind.
                if (option.Type != InstrumentType.Option || future.Type != InstrumentType.Future)
                    throw new ArgumentException("Instrument Match must contain an option and a future");

                // Each match holds its own lease on both instruments. The instruments stay
                // reachable through Option and Future until Dispose frees them.
                _optionLease = option.LeaseStore.Add(this);
                _futureLease = future.LeaseStore.Add(this);

                OptionDescription = option.ShortDescription;
                FutureDescription = future.ShortDescription;

                // Building a match writes the future into option.Underlying as a side effect.
                // Every place that creates an InstrumentMatch (automatic discovery, btnMatch and
                // AddOption) therefore also pairs the instrument itself, not just the UI row.
                option.Underlying = future;
            }

            ~InstrumentMatch()
            {
                Dispose(false);
            }

            /// <summary>
            /// Neither lessee reports a lease root; both return null.
            /// </summary>
            ILeaseRoot IReferenceLessee.GetLeaseRoot(LeasedReference leasedRef)
            {
                return null;
            }

            /// <summary>
            /// When the lease store asks for a reference back, the lessee frees it immediately.
            /// </summary>
            void IReferenceLessee.Free(LeasedReference leasedRef)
            {
                leasedRef.Free();
            }

            public void Dispose()
            {
                this.Dispose(true);
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// Both leases are freed whether the call comes from Dispose or from the finalizer; the
            /// flag is not consulted.
            /// </summary>
            private void Dispose(bool disposing)
            {
                _optionLease.Free();
                _futureLease.Free();
            }
        }

        public sealed class OptionInstrument : IReferenceLessee, IDisposable
        {
            private readonly LeasedReference<IInstrumentGreek> _instrumentLease;

            public IInstrumentGreek Instrument
            {
                get { return _instrumentLease.Reference; }
            }

            public string Description { get; private set; }

            public string Adapter { get; private set; }

            public OptionInstrument(IInstrumentGreek instrument)
            {
                _instrumentLease = instrument.LeaseStore.Add(this);
                // Description and Adapter are copied once, through the lease's reference, so later
                // changes to the instrument do not update the row.
                Description = Instrument.ShortDescription;
                Adapter = Instrument.Source;
            }

            ~OptionInstrument()
            {
                Dispose(false);
            }

            ILeaseRoot IReferenceLessee.GetLeaseRoot(LeasedReference leasedRef)
            {
                return null;
            }

            void IReferenceLessee.Free(LeasedReference leasedRef)
            {
                leasedRef.Free();
            }

            public void Dispose()
            {
                this.Dispose(false);
                GC.SuppressFinalize(this);
            }

            private void Dispose(bool disposing)
            {
                _instrumentLease.Free();
            }
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.dgvOptions = new BRINENOR.GK3.Controls.DataGridViewThrottledPaint();
            this.descriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.adapterDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.optionInstrumentBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.instrumentPicker = new BRINENOR.GK3.Controls.InstrumentPicker();
            this.dgvMatches = new BRINENOR.GK3.Controls.DataGridViewThrottledPaint();
            this.optionDescriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.futureDescriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.instrumentMatchBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.btnUnmatch = new System.Windows.Forms.Button();
            this.btnMatch = new System.Windows.Forms.Button();
            System.Windows.Forms.Label label1 = new System.Windows.Forms.Label();
            System.Windows.Forms.Panel panel1 = new System.Windows.Forms.Panel();
            System.Windows.Forms.Label label2 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgvOptions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.optionInstrumentBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvMatches)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.instrumentMatchBindingSource)).BeginInit();
            panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // dgvOptions
            // 
            this.dgvOptions.AllowUserToResizeRows = false;
            this.dgvOptions.AutoGenerateColumns = false;
            this.dgvOptions.BackgroundColor = System.Drawing.Color.Gainsboro;
            this.dgvOptions.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvOptions.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.descriptionDataGridViewTextBoxColumn,
            this.adapterDataGridViewTextBoxColumn});
            this.dgvOptions.DataSource = this.optionInstrumentBindingSource;
            this.dgvOptions.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(240)))), ((int)(((byte)(240)))));
            this.dgvOptions.Location = new System.Drawing.Point(10, 66);
            this.dgvOptions.Name = "dgvOptions";
            this.dgvOptions.RowHeadersVisible = false;
            this.dgvOptions.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvOptions.Size = new System.Drawing.Size(291, 105);
            this.dgvOptions.TabIndex = 0;
            this.dgvOptions.SelectionChanged += new System.EventHandler(dgvOptions_SelectionChanged);
            // 
            // descriptionDataGridViewTextBoxColumn
            // 
            this.descriptionDataGridViewTextBoxColumn.DataPropertyName = "Description";
            this.descriptionDataGridViewTextBoxColumn.HeaderText = "Description";
            this.descriptionDataGridViewTextBoxColumn.Name = "descriptionDataGridViewTextBoxColumn";
            this.descriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.descriptionDataGridViewTextBoxColumn.Width = 200;
            // 
            // adapterDataGridViewTextBoxColumn
            // 
            this.adapterDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.adapterDataGridViewTextBoxColumn.DataPropertyName = "Adapter";
            this.adapterDataGridViewTextBoxColumn.HeaderText = "Source";
            this.adapterDataGridViewTextBoxColumn.Name = "adapterDataGridViewTextBoxColumn";
            this.adapterDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // optionInstrumentBindingSource
            // 
            this.optionInstrumentBindingSource.DataSource = typeof(BRINENOR.GK3.Forms.InstrumentManagerForm.OptionInstrument);
            // 
            // instrumentPicker
            // 
            this.instrumentPicker.Location = new System.Drawing.Point(316, 46);
            this.instrumentPicker.Name = "instrumentPicker";
            this.instrumentPicker.Size = new System.Drawing.Size(302, 125);
            this.instrumentPicker.TabIndex = 1;
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label1.Location = new System.Drawing.Point(7, 21);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(250, 16);
            label1.TabIndex = 2;
            label1.Text = "Unable To Locate Underlying Future For:";
            // 
            // dgvMatches
            // 
            this.dgvMatches.AllowUserToResizeRows = false;
            this.dgvMatches.AutoGenerateColumns = false;
            this.dgvMatches.BackgroundColor = System.Drawing.Color.Gainsboro;
            this.dgvMatches.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvMatches.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.optionDescriptionDataGridViewTextBoxColumn,
            this.futureDescriptionDataGridViewTextBoxColumn});
            this.dgvMatches.DataSource = this.instrumentMatchBindingSource;
            this.dgvMatches.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.dgvMatches.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(240)))), ((int)(((byte)(240)))));
            this.dgvMatches.Location = new System.Drawing.Point(10, 232);
            this.dgvMatches.Name = "dgvMatches";
            this.dgvMatches.RowHeadersVisible = false;
            this.dgvMatches.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvMatches.Size = new System.Drawing.Size(611, 150);
            this.dgvMatches.TabIndex = 3;
            this.dgvMatches.SelectionChanged += new System.EventHandler(dgvMatches_SelectionChanged);
            // 
            // optionDescriptionDataGridViewTextBoxColumn
            // 
            this.optionDescriptionDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.optionDescriptionDataGridViewTextBoxColumn.DataPropertyName = "OptionDescription";
            this.optionDescriptionDataGridViewTextBoxColumn.FillWeight = 50F;
            this.optionDescriptionDataGridViewTextBoxColumn.HeaderText = "Option Description";
            this.optionDescriptionDataGridViewTextBoxColumn.Name = "optionDescriptionDataGridViewTextBoxColumn";
            this.optionDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // futureDescriptionDataGridViewTextBoxColumn
            // 
            this.futureDescriptionDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.futureDescriptionDataGridViewTextBoxColumn.DataPropertyName = "FutureDescription";
            this.futureDescriptionDataGridViewTextBoxColumn.FillWeight = 50F;
            this.futureDescriptionDataGridViewTextBoxColumn.HeaderText = "Future Description";
            this.futureDescriptionDataGridViewTextBoxColumn.Name = "futureDescriptionDataGridViewTextBoxColumn";
            this.futureDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // instrumentMatchBindingSource
            // 
            this.instrumentMatchBindingSource.DataSource = typeof(BRINENOR.GK3.Forms.InstrumentManagerForm.InstrumentMatch);
            // 
            // panel1
            // 
            panel1.BackColor = System.Drawing.Color.White;
            panel1.Controls.Add(label2);
            panel1.Controls.Add(this.btnUnmatch);
            panel1.Controls.Add(this.btnMatch);
            panel1.Controls.Add(this.dgvOptions);
            panel1.Controls.Add(label1);
            panel1.Controls.Add(this.dgvMatches);
            panel1.Controls.Add(this.instrumentPicker);
            panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            panel1.Location = new System.Drawing.Point(10, 10);
            panel1.Name = "panel1";
            panel1.Padding = new System.Windows.Forms.Padding(10);
            panel1.Size = new System.Drawing.Size(631, 392);
            panel1.TabIndex = 4;
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            label2.Location = new System.Drawing.Point(313, 21);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(210, 16);
            label2.TabIndex = 6;
            label2.Text = "Select Underlying Future to Match:";
            // 
            // btnUnmatch
            // 
            this.btnUnmatch.Image = global::BRINENOR.GK3.Properties.Resources.arrow_double_black_up;
            this.btnUnmatch.Location = new System.Drawing.Point(10, 203);
            this.btnUnmatch.Name = "btnUnmatch";
            this.btnUnmatch.Size = new System.Drawing.Size(608, 23);
            this.btnUnmatch.TabIndex = 5;
            this.btnUnmatch.Text = "Unmatch Instruments";
            this.btnUnmatch.UseVisualStyleBackColor = true;
            this.btnUnmatch.Click += new System.EventHandler(this.btnUnmatch_Click);
            // 
            // btnMatch
            // 
            this.btnMatch.BackgroundImage = global::BRINENOR.GK3.Properties.Resources.arrow_double_black;
            this.btnMatch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.btnMatch.Location = new System.Drawing.Point(10, 177);
            this.btnMatch.Name = "btnMatch";
            this.btnMatch.Size = new System.Drawing.Size(608, 23);
            this.btnMatch.TabIndex = 4;
            this.btnMatch.Text = "Match Instruments";
            this.btnMatch.UseVisualStyleBackColor = true;
            this.btnMatch.Click += new System.EventHandler(this.btnMatch_Click);
            // 
            // InstrumentManagerForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(50)))), ((int)(((byte)(50)))));
            this.ClientSize = new System.Drawing.Size(651, 412);
            this.Controls.Add(panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.Name = "InstrumentManagerForm";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Text = "Instrument Manager";
            ((System.ComponentModel.ISupportInitialize)(this.dgvOptions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.optionInstrumentBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvMatches)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.instrumentMatchBindingSource)).EndInit();
            panel1.ResumeLayout(false);
            panel1.PerformLayout();
            this.ResumeLayout(false);

        }

        private System.ComponentModel.IContainer components;
        private DataGridViewThrottledPaint dgvOptions;
        private InstrumentPicker instrumentPicker;
        private DataGridViewThrottledPaint dgvMatches;
        private BindingSource instrumentMatchBindingSource;
        private Button btnMatch;
        private BindingSource optionInstrumentBindingSource;
        private DataGridViewTextBoxColumn descriptionDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn adapterDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn optionDescriptionDataGridViewTextBoxColumn;
        private DataGridViewTextBoxColumn futureDescriptionDataGridViewTextBoxColumn;
        private Button btnUnmatch;
    }
}
