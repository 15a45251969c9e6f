/*
 * Tool strip items that each host a filter input (a date-time range, a numeric range, a combo box
 * or a text box) and expose what the user entered as an IFilterCriterion. Each item stores its
 * current criterion, ignores an assignment equal to it, and raises CriterionChanged after a real
 * change; subclasses first copy the criterion back into their inputs. Edits flow the other way,
 * through the inputs' change events, so a change can re-enter the setter, and its equality check
 * is what ends that loop. The two range items share end-adjusting logic in
 * ToolStripRangeFilterItem<T>, and every item skips finalizer disposal when running on Mono.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Globalization;
using System.Linq.Expressions;
using System.Reflection;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls.Filtering
{
    /// <summary>
    /// Base for items that host an arbitrary control; subclasses cast Control back to their own
    /// panel type. A null criterion means none is set.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal abstract class ToolStripFilterItem : ToolStripControlHost, IFilterControl
    {
        private IFilterCriterion _criterion;

        public ToolStripFilterItem( Control c ) : base( c ) { }

        protected override void Dispose( bool disposing )
        {
            // On .NET this is true on both paths, so base disposal runs as usual; on Mono only the
            // finalizer call, with disposing false, is dropped.
            if ( HandsOnDispose( disposing ) )
                base.Dispose( disposing );
        }

        /// <summary>
        /// Mono's tool strip host disposes its control from the finalizer too, on the finalizer's
        /// thread, where that ends the process. As on .NET, a filter item's control is disposed
        /// only when disposing.
        /// </summary>
        internal static bool HandsOnDispose( bool disposing )
        {
            return disposing || Type.GetType( "Mono.Runtime" ) == null;
        }

        /// <summary>
        /// Assigning an equal criterion, including null over null, does nothing and raises no
        /// event; any other value is stored and then passed on through OnCriterionChanged, which
        /// subclasses override.
        /// </summary>
        public IFilterCriterion Criterion
        {
            get
            {
                return _criterion;
            }
            set
            {
                if ( Equals( _criterion, value ) )
                    return;

                _criterion = value;
                OnCriterionChanged( EventArgs.Empty );
            }
        }

        public event EventHandler CriterionChanged;

        protected virtual void OnCriterionChanged( EventArgs e )
        {
            var h = CriterionChanged;
            if ( h != null )
                h( this, e );
        }
    }


    /// <summary>
    /// Adds setters for either end of an inclusive range criterion over T; the subclasses call them
    /// from their inputs' ValueChanged handlers.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal abstract class ToolStripRangeFilterItem<T> : ToolStripFilterItem where T : struct, IEquatable<T>, IComparable<T>
    {
        public ToolStripRangeFilterItem( Control c ) : base( c ) { }

        /// <summary>
        /// Null while no criterion is set; otherwise the stored criterion is unboxed, so an item of
        /// this type is expected to hold an InclusiveRangeFilterCriterion&lt;T&gt;.
        /// </summary>
        private InclusiveRangeFilterCriterion<T>? RangeCriterion
        {
            get
            {
                if ( Criterion == null )
                    return null;

                return (InclusiveRangeFilterCriterion<T>) Criterion;
            }
        }

        public void SetRangeStart( T value )
        {
            InclusiveRangeFilterCriterion<T>? rc = RangeCriterion;
            if ( null == rc )
            {
                // With no criterion yet, a parameterless one is assigned first so that an existing
                // end can be read. That assignment raises CriterionChanged too, and the range
                // subclasses do not push a default criterion into their inputs.
                Criterion = new InclusiveRangeFilterCriterion<T>();
                rc = RangeCriterion;
            }

            // A start past the current end is not paired with the old end; the one-argument
            // constructor is used instead. For example, with an end of 10, a start of 12 gives new
            // InclusiveRangeFilterCriterion<T>(12), while a start of 4 gives (4, 10).
            if ( value.CompareTo( rc.Value.Maximum ) > 0 )
                Criterion = new InclusiveRangeFilterCriterion<T>( value );
            else
                Criterion = new InclusiveRangeFilterCriterion<T>( value, rc.Value.Maximum );
        }

        public void SetRangeEnd( T value )
        {
            InclusiveRangeFilterCriterion<T>? rc = RangeCriterion;
            if ( null == rc )
            {
                Criterion = new InclusiveRangeFilterCriterion<T>();
                rc = RangeCriterion;
            }

            // Mirrors SetRangeStart: with a start of 10, an end of 7 gives the one-argument
            // criterion (7), and an end of 15 gives (10, 15).
            if ( value.CompareTo( rc.Value.Minimum ) < 0 )
                Criterion = new InclusiveRangeFilterCriterion<T>( value );
            else
                Criterion = new InclusiveRangeFilterCriterion<T>( rc.Value.Minimum, value );
        }
    }


    /// <summary>
    /// Date-time range item: two DateTimePicker controls with a "to" label between them. Picker
    /// edits feed SetRangeStart and SetRangeEnd, and each criterion change is written back to both
    /// pickers.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class ToolStripDateTimeRange : ToolStripRangeFilterItem<DateTime>
    {
        #region Magic

        static ToolStripDateTimeRange()
        {
            // Builds parameterless delegates to the static SuspendMenuMode and ResumeMenuMode
            // methods of the internal ModalMenuFilter type. The Lazy wrappers mean each method is
            // looked up and compiled only on first use, not when the class loads. Without the type
            // each delegate does nothing.
            Func<string, Action> compile = methodName =>
            {
                Type filter = ModalMenuFilter;
                return filter == null ? () => { } :
                    Expression.Lambda<Action>( Expression.Call( filter.GetMethod( methodName, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic ) ) ).Compile();
            };
            _suspendMenuMode = new Lazy<Action>( () => compile( "SuspendMenuMode" ) );
            _resumeMenuMode = new Lazy<Action>( () => compile( "ResumeMenuMode" ) );
        }

        /// <summary>
        /// Scans every type in the Windows Forms assembly by full name because ModalMenuFilter is a
        /// nested internal type. If no type matches, as in Mono's Windows Forms, whose calendar
        /// drop-down needs no suspension, this returns null and the suspend and resume calls do
        /// nothing.
        /// </summary>
        private static Type ModalMenuFilter
        {
            get
            {
                // The scan runs on every read of this getter, but it is read only inside the
                // compile lambda, so at most once for each delegate.
                return Array.Find( typeof( ToolStripManager ).Assembly.GetTypes(),
                    type => type.FullName == "System.Windows.Forms.ToolStripManager+ModalMenuFilter" );
            }
        }

        private static readonly Lazy<Action> _suspendMenuMode;

        private static readonly Lazy<Action> _resumeMenuMode;

        /// <summary>
        /// Called from either picker's DropDown; the first call triggers the type scan and the
        /// delegate compile.
        /// </summary>
        private static void SuspendMenuMode()
        {
            _suspendMenuMode.Value();
        }

        private static void ResumeMenuMode()
        {
            _resumeMenuMode.Value();
        }

        #endregion

        private MyPanel _myPanel
        {
            get
            {
                return (MyPanel) Control;
            }
        }

        public ToolStripDateTimeRange() : base( new MyPanel() )
        {
            // Assigned before the handlers below are attached, so writing this criterion into the
            // pickers in OnCriterionChanged does not loop back through the ValueChanged handlers.
            Criterion = new InclusiveRangeFilterCriterion<DateTime>( DateTime.Now );

            var s = _myPanel.RangeStart;
            // Both pickers share the drop-down handlers: opening either calendar suspends menu
            // mode and its CloseUp resumes it, so each suspend is paired with one resume.
            s.DropDown += dtp_DropDown;
            s.CloseUp += dtp_CloseUp;
            s.ValueChanged += rangeStart_ValueChanged;

            var e = _myPanel.RangeEnd;
            e.DropDown += dtp_DropDown;
            e.CloseUp += dtp_CloseUp;
            e.ValueChanged += rangeEnd_ValueChanged;
        }

        private void dtp_DropDown( object sender, EventArgs e )
        {
            SuspendMenuMode();
        }

        private void dtp_CloseUp( object sender, EventArgs e )
        {
            ResumeMenuMode();
        }

        private void rangeStart_ValueChanged( object sender, EventArgs e )
        {
            // Writing the result back in OnCriterionChanged can change the other picker and raise
            // its ValueChanged, which re-enters this class; the chain stops once the rebuilt
            // criterion equals the stored one.
            SetRangeStart( _myPanel.RangeStart.Value );
        }

        private void rangeEnd_ValueChanged( object sender, EventArgs e )
        {
            SetRangeEnd( _myPanel.RangeEnd.Value );
        }

        protected override void OnCriterionChanged( EventArgs e )
        {
            var c = (InclusiveRangeFilterCriterion<DateTime>) Criterion;
            // A default criterion, as assigned by SetRangeStart or SetRangeEnd when none exists,
            // is not copied into the pickers. The start is written before the end.
            if ( c != default(InclusiveRangeFilterCriterion<DateTime>) )
            {
                _myPanel.RangeStart.Value = c.Minimum;
                _myPanel.RangeEnd.Value = c.Maximum;
            }

            base.OnCriterionChanged( e );
        }

        #region My panel (tricky stuff)

        /// <summary>
        /// One row, three columns: start picker, auto-sized "to" label, end picker. The two 50%
        /// columns split the width of 420 left after the label, so both pickers stay the same
        /// width. Layout is suspended while columns and controls are added.
        /// </summary>
        private class MyPanel : TableLayoutPanel
        {
            /// <summary>
            /// The format joins the current culture's short date and long time, e.g. "M/d/yyyy
            /// h:mm:ss tt" under en-US, so seconds are shown. Both pickers start from one shared
            /// now, so the initial range is a single instant.
            /// </summary>
            private void InitializeComponent()
            {
                string format = DateTimeFormatInfo.CurrentInfo.ShortDatePattern + " " + DateTimeFormatInfo.CurrentInfo.LongTimePattern;
                var now = DateTime.Now;
                RangeStart = new DateTimePicker {
                    Format = DateTimePickerFormat.Custom, CustomFormat = format, Value = now, Dock = DockStyle.Fill
                };
                var to = new Label {
                    Text = "to", AutoSize = true, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter
                };
                RangeEnd = new DateTimePicker {
                    Format = DateTimePickerFormat.Custom, CustomFormat = format, Value = now, Dock = DockStyle.Fill
                };
                SuspendLayout();
                Width = 420;
                RowCount = 1;
                ColumnCount = 3;
                ColumnStyles.Add( new ColumnStyle {
                    SizeType = SizeType.Percent, Width = 50.0F
                } );
                ColumnStyles.Add( new ColumnStyle {
                    SizeType = SizeType.AutoSize
                } );
                ColumnStyles.Add( new ColumnStyle {
                    SizeType = SizeType.Percent, Width = 50.0F
                } );
                Controls.Add( RangeStart, 0, 0 );
                Controls.Add( to, 1, 0 );
                Controls.Add( RangeEnd, 2, 0 );
                ResumeLayout();
            }

            public MyPanel()
            {
                InitializeComponent();
            }

            public DateTimePicker RangeStart
            {
                get;
                private set;
            }

            public DateTimePicker RangeEnd
            {
                get;
                private set;
            }
        }

        #endregion
    }


    /// <summary>
    /// Combo box item whose criterion is a DiscreetValueFilterCriterion for the selected item,
    /// rebuilt when the user commits a selection or when SetCriterionToSelection is called.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class ToolStripFilterComboBox : ToolStripComboBox, IFilterControl
    {
        /// <summary>
        /// Null until the first criterion is set; the Criterion getter then returns null.
        /// </summary>
        private DiscreetValueFilterCriterion? _criterion;

        public ToolStripFilterComboBox()
        {
            SelectedText = "All";
            // Mono's tool strip combo box does not hand on its box's committed selection.
            if ( Type.GetType( "Mono.Runtime" ) != null )
                ComboBox.SelectionChangeCommitted += ( sender, e ) => OnSelectionChangeCommitted( e );
        }

        protected override void Dispose( bool disposing )
        {
            // Same Mono finalizer rule as ToolStripFilterItem, shared through its helper because
            // this class derives from ToolStripComboBox instead.
            if ( ToolStripFilterItem.HandsOnDispose( disposing ) )
                base.Dispose( disposing );
        }

        protected override void OnSelectionChangeCommitted( EventArgs e )
        {
            base.OnSelectionChangeCommitted( e );
            // SelectionChangeCommitted is raised for user selections, not for SelectedItem set in
            // code, so the write in OnCriterionChanged does not come back here.
            Criterion = new DiscreetValueFilterCriterion( SelectedItem, true );
        }

        public IFilterCriterion Criterion
        {
            get
            {
                return _criterion;
            }
            set
            {
                if ( null == value )
                    throw new ArgumentNullException( "value" );

                // Only a DiscreetValueFilterCriterion is accepted: null throws
                // ArgumentNullException and any other criterion type throws ArgumentException.
                var c = value as DiscreetValueFilterCriterion?;
                if ( null == c )
                    throw new ArgumentException( "value is not of type " + typeof( DiscreetValueFilterCriterion ).FullName, "value" );

                DiscreetValueFilterCriterion v = (DiscreetValueFilterCriterion) c;
                // While _criterion has no value, this comparison is false, so the first assignment
                // is always stored and announced.
                if ( _criterion.Equals( v ) )
                    return;

                _criterion = v;
                OnCriterionChanged( EventArgs.Empty );
            }
        } 

        public void SetCriterionToSelection()
        {
            Criterion = new DiscreetValueFilterCriterion( SelectedItem, true );
        }

        public event EventHandler CriterionChanged;

        protected virtual void OnCriterionChanged( EventArgs e )
        {
            // The selection is moved to the criterion's value only when it differs, and listeners
            // are notified after that.
            if ( !Equals( SelectedItem, _criterion.Value.Value ) )
                SelectedItem = _criterion.Value.Value;

            var h = CriterionChanged;
            if ( h != null )
                h( this, e );
        }
    }


    /// <summary>
    /// Text box item whose criterion is a StringContainsFilterCriterion holding the current text,
    /// rebuilt on every text change.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class ToolStripFilterTextBox : ToolStripTextBox, IFilterControl
    {
        private StringContainsFilterCriterion _criterion;

        protected override void Dispose( bool disposing )
        {
            if ( ToolStripFilterItem.HandsOnDispose( disposing ) )
                base.Dispose( disposing );
        }

        protected override void OnTextChanged( EventArgs e )
        {
            base.OnTextChanged( e );
            Criterion = new StringContainsFilterCriterion( Text );
        }

        public IFilterCriterion Criterion
        {
            get
            {
                // Empty or null text reads as no criterion, so clearing the box removes the
                // filter. The setter still rejects null; to clear, assign a criterion with an
                // empty fragment.
                if ( _criterion.Fragment == "" || _criterion.Fragment == null )
                    return null;

                return _criterion;
            }
            set
            {
                if ( null == value )
                    throw new ArgumentNullException( "value" );

                var c = value as StringContainsFilterCriterion?;
                if ( null == c )
                    throw new ArgumentException( "value is not of type " + typeof( StringContainsFilterCriterion ).FullName, "value" );

                StringContainsFilterCriterion v = (StringContainsFilterCriterion) c;
                if ( _criterion.Equals( v ) )
                    return;

                _criterion = v;
                OnCriterionChanged( EventArgs.Empty );
            }
        }

        public event EventHandler CriterionChanged;

        public void SetCriterionToSelection()
        {
            Criterion = new StringContainsFilterCriterion( Text );
        }

        protected virtual void OnCriterionChanged( EventArgs e )
        {
            // Text is written only when it differs; that write raises TextChanged, which builds an
            // equal criterion that the setter ignores.
            if ( !Equals( Text, _criterion.Fragment ) )
                Text = _criterion.Fragment;

            var h = CriterionChanged;
            if ( h != null )
                h( this, e );
        }
    }


    /// <summary>
    /// Numeric range item: two NumericUpDown boxes with a "to" label. Unlike the date-time item, no
    /// criterion is assigned in the constructor, so Criterion stays null until a box value changes.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class ToolStripNumericRange : ToolStripRangeFilterItem<decimal>
    {
        private MyPanel _myPanel
        {
            get
            {
                return (MyPanel) Control;
            }
        }

        public ToolStripNumericRange() : base( new MyPanel() )
        {
            var s = _myPanel.RangeStart;
            s.ValueChanged += rangeStart_ValueChanged;

            var e = _myPanel.RangeEnd;
            e.ValueChanged += rangeEnd_ValueChanged;
        }

        private void rangeStart_ValueChanged( object sender, EventArgs e )
        {
            // Each box sets its own end through the base class; OnCriterionChanged then writes
            // both ends back into the boxes.
            SetRangeStart( _myPanel.RangeStart.Value );
        }

        private void rangeEnd_ValueChanged( object sender, EventArgs e )
        {
            SetRangeEnd( _myPanel.RangeEnd.Value );
        }

        /// <summary>
        /// Bounds go to both boxes, so either end accepts the same values; the getter reads the
        /// start box. If a new bound excludes a box's current value, NumericUpDown moves the value
        /// into range, which raises ValueChanged and updates the criterion.
        /// </summary>
        public decimal MinimumValue
        {
            get
            {
                return _myPanel.RangeStart.Minimum;
            }
            set
            {
                _myPanel.RangeStart.Minimum = value;
                _myPanel.RangeEnd.Minimum = value;
            }
        }

        /// <summary>
        /// The getter reads the end box; the setter keeps both boxes' maximums equal.
        /// </summary>
        public decimal MaximumValue
        {
            get
            {
                return _myPanel.RangeEnd.Maximum;
            }
            set
            {
                _myPanel.RangeStart.Maximum = value;
                _myPanel.RangeEnd.Maximum = value;
            }
        }

        public decimal Increment
        {
            get
            {
                return _myPanel.RangeStart.Increment;
            }
            set
            {
                _myPanel.RangeStart.Increment = value;
                _myPanel.RangeEnd.Increment = value;
            }
        }

        /// <summary>
        /// Both boxes display with the same precision.
        /// </summary>
        public int DecimalPlaces
        {
            get
            {
                return _myPanel.RangeStart.DecimalPlaces;
            }
            set
            {
                _myPanel.RangeStart.DecimalPlaces = value;
                _myPanel.RangeEnd.DecimalPlaces = value;
            }
        }

        protected override void OnCriterionChanged( EventArgs e )
        {
            var c = (InclusiveRangeFilterCriterion<decimal>) Criterion;
            // NumericUpDown throws ArgumentOutOfRangeException for a Value outside its Minimum and
            // Maximum. Any criterion set here must therefore lie within
            // MinimumValue..MaximumValue. A default criterion is not pushed into the boxes.
            if ( c != default(InclusiveRangeFilterCriterion<decimal>) )
            {
                _myPanel.RangeStart.Value = c.Minimum;
                _myPanel.RangeEnd.Value = c.Maximum;
            }

            base.OnCriterionChanged( e );
        }

        /// <summary>
        /// Exposes the boxes directly; value changes made through them still reach the criterion
        /// through the ValueChanged handlers.
        /// </summary>
        public NumericUpDown startNud
        {
            get
            {
                return _myPanel.RangeStart;
            }
        }

        public NumericUpDown endNud
        {
            get
            {
                return _myPanel.RangeEnd;
            }
        }

        #region My panel (tricky stuff)

        /// <summary>
        /// Same layout as the date-time panel, with NumericUpDown boxes in place of the pickers.
        /// </summary>
        private class MyPanel : TableLayoutPanel
        {
            /// <summary>
            /// Both boxes start at 0 and keep the NumericUpDown defaults (Minimum 0, Maximum 100,
            /// Increment 1, DecimalPlaces 0) until the item's properties change them.
            /// </summary>
            private void InitializeComponent()
            {
                RangeStart = new NumericUpDown {
                    Value = 0, Dock = DockStyle.Fill
                };
                var to = new Label {
                    Text = "to", AutoSize = true, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter
                };
                RangeEnd = new NumericUpDown {
                    Value = 0, Dock = DockStyle.Fill
                };
                SuspendLayout();
                Width = 420;
                RowCount = 1;
                ColumnCount = 3;
                ColumnStyles.Add( new ColumnStyle {
                    SizeType = SizeType.Percent, Width = 50.0F
                } );
                ColumnStyles.Add( new ColumnStyle {
                    SizeType = SizeType.AutoSize
                } );
                ColumnStyles.Add( new ColumnStyle {
                    SizeType = SizeType.Percent, Width = 50.0F
                } );
                Controls.Add( RangeStart, 0, 0 );
                Controls.Add( to, 1, 0 );
                Controls.Add( RangeEnd, 2, 0 );
                ResumeLayout();
            }

            public MyPanel()
            {
                InitializeComponent();
            }

            public NumericUpDown RangeStart
            {
                get;
                private set;
            }

            public NumericUpDown RangeEnd
            {
                get;
                private set;
            }
        }

        #endregion
    }
}
