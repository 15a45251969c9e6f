/*
 * Builds a context menu for one DataGridView column whose items edit, apply and clear that
 * column's filter criteria in a SuperBindingList, and let the user freeze or hide any grid column.
 * The constructor picks a factory, chosen from the column's value type, that makes one filter
 * input per criterion. Existing criteria become inputs placed above
 * afterFilterCriteriaToolStripSeparator, followed by one blank input. When the blank input reports
 * a criterion, AddFilterCriteria appends a new blank one, so the rows grow as the user fills them.
 * Apply collects every input's criterion into the list, reapplies it and sets the header marker
 * through FilterColumn.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Reflection;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms;
using System.Drawing;
using BRINENOR.CALRAREN;
using BRINENOR.GK3.Controls.Filtering;

namespace BRINENOR.GK3.Controls.Filtering
{
    /// <summary>
    /// T is the list's item type; its property descriptors supply the column type when the grid
    /// leaves ValueType unset.
    /// </summary>
    internal class FilterContextMenu<T> : UserControl where T : class
    {
        /// <summary>
        /// List whose per-property filters this menu reads and rewrites, keyed by the column's
        /// DataPropertyName.
        /// </summary>
        private readonly SuperBindingList<T> _underlyingSource;
        /// <summary>
        /// Wraps the target column so the header marker can be updated after filters are applied or
        /// removed.
        /// </summary>
        private readonly FilterColumn _column;
        /// <summary>
        /// Set once in the constructor from the column type; takes an existing criterion, or null
        /// for a blank input, and returns the matching input item.
        /// </summary>
        private readonly Func<IFilterCriterion, ToolStripItem> _createFilterItem;

        private IContainer components;
        private ContextMenuStrip contextMenuStrip;
        private ToolStripSeparator afterFilterCriteriaToolStripSeparator;
        private ToolStripMenuItem deleteLastFilterCriterionToolStripMenuItem;
        private ToolStripMenuItem removeFiltersToolStripMenuItem;
        private ToolStripMenuItem applyFilterCriteriaToolStripMenuItem;
        private ToolStripSeparator afterFilterToolStripSeparator;
        private ToolStripMenuItem columnFreezingToolStripMenuItem;
        private ToolStripMenuItem columnVisibilityToolStripMenuItem;
        private ToolStripMenuItem includeEmptyValuesToolStripMenuItem;

        /// <summary>
        /// critList holds criteria already on the column; null builds the menu with only a blank
        /// input. Throws NotSupportedException when the column type has no input control.
        /// </summary>
        public FilterContextMenu(SuperBindingList<T> underlying, DataGridViewColumn column, DataGridView dataGridView, IEnumerable<IFilterCriterion> critList = null)
        {
            InitializeComponent();
            _column = new FilterColumn(column);
            _underlyingSource = underlying;
            DataGridViewColumn endColumn = _column.Column;

            // The root freeze item mirrors the target column; its submenu, rebuilt below, holds
            // one entry per grid column.
            columnFreezingToolStripMenuItem.Checked = endColumn.Frozen;

            // Create a filter item which is specific for the type of the column
            // Mono's grid leaves a bound column's value type unset; it is the bound property's type.
            Type colValType = endColumn.ValueType ?? TypeDescriptor.GetProperties(typeof(T))[endColumn.DataPropertyName].PropertyType;
            // Stays null unless a branch below sets it; a null left here is caught after the type
            // checks.
            _createFilterItem = null;
            // Enum columns get a drop-down list of every enum value; an existing criterion must be
            // a DiscreetValueFilterCriterion, whose Value is preselected.
            if (colValType.IsEnum)
            {
                _createFilterItem = (x =>
                {
                    var ds = new ToolStripFilterComboBox
                    {
                        DropDownStyle = ComboBoxStyle.DropDownList,
                        FlatStyle = FlatStyle.System
                    };

                    ds.Items.AddRange(colValType.GetEnumValues().Cast<object>().ToArray());

                    if (x != null)
                    {
                        var cr = (DiscreetValueFilterCriterion)x;
                        ds.SelectedItem = cr.Value;
                        // Called after SelectedItem is set, so the control's criterion is taken
                        // from the restored value.
                        ds.SetCriterionToSelection();
                    }
                    return ds;
                });
            }
            else
            {
                // Each integral factory is built at most once per constructor and shared by every
                // type code of its group.
                Func<IFilterCriterion, ToolStripItem> createIntegralFilterItem = null;
                Func<IFilterCriterion, ToolStripItem> createSignedIntegralFilterItem = null;
                TypeCode typeCode = Type.GetTypeCode(colValType);
                // For a Nullable type Type.GetTypeCode returns Object, so the switch uses the
                // underlying type instead; e.g. int? becomes Int32, gets the signed range input
                // and shows Include Empty Values. Without this redirect such a type would match no
                // case and end in NotSupportedException.
                Type undType = Nullable.GetUnderlyingType(colValType);
                if (undType != null)
                {
                    colValType = undType; // redirect type to underlying type
                    includeEmptyValuesToolStripMenuItem.Visible = true;
                    typeCode = Type.GetTypeCode(undType);
                }
                // Read the public static MinValue or MaxValue field of the primitive type by
                // reflection and widen it to decimal; e.g. Int16 gives -32768 and 32767, and
                // UInt64's 18446744073709551615 still fits in decimal.
                Func<Type, decimal> getMinValue = t => Convert.ToDecimal(t.GetField("MinValue", BindingFlags.Public | BindingFlags.Static).GetValue(null));
                Func<Type, decimal> getMaxValue = t => Convert.ToDecimal(t.GetField("MaxValue", BindingFlags.Public | BindingFlags.Static).GetValue(null));
                switch (typeCode)
                {
                    // Boolean and Char set no factory, so such columns end in
                    // NotSupportedException.
                    case TypeCode.Boolean:
                        break;
                    case TypeCode.Char:
                        break;
                    case TypeCode.SByte:
                    case TypeCode.Int16:
                    case TypeCode.Int32:
                    case TypeCode.Int64:
                        if (createSignedIntegralFilterItem == null)
                        {
                            createSignedIntegralFilterItem = new Func<IFilterCriterion, ToolStripItem>(x =>
                            {
                                // Signed integers get a whole-number range input bounded by the
                                // type's own limits, e.g. SByte gives -128 to 127; an existing
                                // criterion must be an InclusiveRangeFilterCriterion<decimal>.
                                var ud = new ToolStripNumericRange
                                {
                                    Increment = 1,
                                    DecimalPlaces = 0,
                                    MinimumValue = getMinValue(colValType),
                                    MaximumValue = getMaxValue(colValType)
                                };

                                if (x != null)
                                {
                                    // Restores both bounds of the saved range into the new input.
                                    var cr = (InclusiveRangeFilterCriterion<decimal>)x;
                                    ud.SetRangeStart(cr.Minimum);
                                    ud.SetRangeEnd(cr.Maximum);
                                }

                                return ud;
                            });
                        }
                        _createFilterItem = createSignedIntegralFilterItem;
                        break;
                    case TypeCode.Byte:
                    case TypeCode.UInt16:
                    case TypeCode.UInt32:
                    case TypeCode.UInt64:
                        if (createIntegralFilterItem == null)
                        {
                            createIntegralFilterItem = new Func<IFilterCriterion, ToolStripItem>(x =>
                            {
                                // Unsigned types run from zero to the type's MaxValue, e.g. Byte
                                // gives 0 to 255.
                                var ud = new ToolStripNumericRange
                                {
                                    Increment = 1,
                                    DecimalPlaces = 0,
                                    MinimumValue = 0,
                                    MaximumValue = getMaxValue(colValType)
                                };
                                if (x != null)
                                {
                                    var cr = (InclusiveRangeFilterCriterion<decimal>)x;
                                    ud.SetRangeStart(cr.Minimum);
                                    ud.SetRangeEnd(cr.Maximum);
                                }
                                return ud;
                            });
                        }
                        _createFilterItem = createIntegralFilterItem;
                        break;
                    case TypeCode.Single:
                    case TypeCode.Double:
                    case TypeCode.Decimal:
                        _createFilterItem = x =>
                        {
                            // Floating and decimal columns share one input stepping by 0.25 with
                            // three decimals and the full decimal range as limits.
                            var ud = new ToolStripNumericRange
                            {
                                Increment = 0.25m,
                                DecimalPlaces = 3,
                                MinimumValue = decimal.MinValue,
                                MaximumValue = decimal.MaxValue
                            };

                            if (x != null)
                            {
                                InclusiveRangeFilterCriterion<decimal> cr = (InclusiveRangeFilterCriterion<decimal>)x;
                                ud.SetRangeStart(cr.Minimum);
                                ud.SetRangeEnd(cr.Maximum);
                            }
                            return ud;
                        };
                        break;
                    case TypeCode.DateTime:
                        // An existing date criterion is shown in the range input's pickers.
                        _createFilterItem = x =>
                        {
                            var dr = new ToolStripDateTimeRange();
                            if (x != null)
                                dr.Criterion = x;
                            return dr;
                        };
                        break;
                    case TypeCode.String:
                        _createFilterItem = x =>
                        {
                            // Text columns filter by substring; a saved
                            // StringContainsFilterCriterion puts its Fragment back into the box.
                            var di = new ToolStripFilterTextBox { BackColor = Color.WhiteSmoke };

                            if (x != null)
                            {
                                StringContainsFilterCriterion cr = (StringContainsFilterCriterion)x;
                                di.Text = cr.Fragment;
                                di.SetCriterionToSelection();
                            }
                            return di;
                        };
                        break;
                }

                // Checked after the switch, so for these types the text-box factory replaces
                // whatever the switch chose.
                if (colValType == typeof(Account) || colValType == typeof(OrderID))
                {
                    _createFilterItem = x =>
                    {
                        var di = new ToolStripFilterTextBox { BackColor = Color.WhiteSmoke };

                        if (x != null)
                        {
                            var cr = (StringContainsFilterCriterion)x;
                            di.Text = cr.Fragment;
                            di.SetCriterionToSelection();
                        }
                        return di;
                    };
                }
                else if (colValType == typeof(Price))
                {
                    // Price columns also use the substring text box with a
                    // StringContainsFilterCriterion.
                    _createFilterItem = x =>
                    {
                        var di = new ToolStripFilterTextBox { BackColor = Color.WhiteSmoke };

                        if (x != null)
                        {
                            var cr = (StringContainsFilterCriterion)x;
                            di.Text = cr.Fragment;
                            di.SetCriterionToSelection();
                        }
                        return di;
                    };
                }
            }

            // Reached for Boolean, Char and any type that no branch matched, e.g. a non-nullable
            // Guid.
            if (_createFilterItem == null)
            {
                throw new NotSupportedException("No filter mechanism implemented for type " + colValType.FullName);
            }

            // Both command items start disabled; AddFilterCriteria below enables them once the
            // blank input is in place.
            deleteLastFilterCriterionToolStripMenuItem.Enabled = false;
            applyFilterCriteriaToolStripMenuItem.Enabled = false;
            // The checkbox shows the stored include-empty setting; if this changes Checked,
            // CheckedChanged fires and writes the same value back.
            includeEmptyValuesToolStripMenuItem.Checked = _underlyingSource.GetIncludeNullValues(_column.PropertyName);

            // Removes every item ahead of the separator so its index counts exactly the filter
            // inputs above it, which AddFilterCriteria and the delete handler rely on.
            ToolStripItemCollection items = contextMenuStrip.Items;
            while (items[0] != afterFilterCriteriaToolStripSeparator)
                items.RemoveAt(0);

            AddFilterCriteria(critList);
            // With no saved criteria only the blank input exists, so there is nothing to delete,
            // while Apply stays enabled.
            if(critList == null)
            {
                deleteLastFilterCriterionToolStripMenuItem.Enabled = false;
                applyFilterCriteriaToolStripMenuItem.Enabled = true;
            }

            // Rebuilt from scratch in DisplayIndex order so both submenus list columns as the user
            // sees them, e.g. a column dragged to the front is listed first.
            columnFreezingToolStripMenuItem.DropDownItems.Clear();
            columnVisibilityToolStripMenuItem.DropDownItems.Clear();
            IEnumerable<DataGridViewColumn> orderedColumns = dataGridView.Columns.Cast<DataGridViewColumn>().OrderBy(col => col.DisplayIndex);
            foreach (DataGridViewColumn tcolumn in orderedColumns)
            {
                MakeSetFreezeStripItem(tcolumn, columnFreezingToolStripMenuItem.DropDownItems);
                MakeToggleVisibleStripItem(tcolumn, columnVisibilityToolStripMenuItem.DropDownItems);
            }
        }

        /// <summary>
        /// Inserts each given criterion's input just above the separator, which keeps them in list
        /// order, then adds one blank input last; only that blank input is subscribed to
        /// CriterionChanged.
        /// </summary>
        private void AddFilterCriteria(IEnumerable<IFilterCriterion> critList = null)
        {
            if (_createFilterItem == null)
            {
                // The factory must be set first, so this may only run after the constructor's type
                // checks.
                throw new InvalidOperationException();
            }

            ToolStripItemCollection items = this.contextMenuStrip.Items;
            if (critList != null)
            {
                foreach (IFilterCriterion filterCriterion in critList)
                {
                    ToolStripItem toolStripItem = _createFilterItem(filterCriterion);
                    // Looking up the separator's index on each insert places the new item just
                    // above it, after those already added.
                    items.Insert(this.contextMenuStrip.Items.IndexOf(this.afterFilterCriteriaToolStripSeparator), toolStripItem);
                }
            }
            ToolStripItem di = this._createFilterItem(null);
            // Every item the factory returns needs to implement IFilterControl, since the blank
            // input is subscribed through that interface.
            IFilterControl filterControl = (di as IFilterControl);
            filterControl.CriterionChanged += this.filterControl_CriterionChanged;
            items.Insert(this.contextMenuStrip.Items.IndexOf(this.afterFilterCriteriaToolStripSeparator), di);
            this.deleteLastFilterCriterionToolStripMenuItem.Enabled = true;
            this.applyFilterCriteriaToolStripMenuItem.Enabled = true;
        }

        /// <summary>
        /// Runs when the trailing blank input first gets a criterion: a fresh blank input is added
        /// below it and the handler is detached from the sender, so later edits to that row add no
        /// further rows. This keeps exactly one listening blank input at the end.
        /// </summary>
        private void filterControl_CriterionChanged(object sender, EventArgs e)
        {
            AddFilterCriteria();
            
            // Unregister the event
            IFilterControl filterControl = (sender as IFilterControl);
            filterControl.CriterionChanged -= this.filterControl_CriterionChanged;
        }

        /// <summary>
        /// Keeps the root menu open while an item is pressed; the matching MouseUp helper restores
        /// AutoClose.
        /// </summary>
        private void disableContextMenuRootAutoClose(object sender, MouseEventArgs e)
        {
            contextMenuStrip.AutoClose = false;
        }

        private void enableContextMenuRootAutoClose(object sender, MouseEventArgs e)
        {
            contextMenuStrip.AutoClose = true;
        }

        /// <summary>
        /// Adds a submenu entry that toggles Frozen on one grid column; the column is kept in Tag
        /// so every entry can be re-read later.
        /// </summary>
        private void MakeSetFreezeStripItem(DataGridViewColumn column, ToolStripItemCollection dropDownItems)
        {
            var toolStripItem = new ToolStripMenuItem(column.HeaderText)
            {
                Checked = column.Frozen,
                Tag = column
            };
            
            // AutoClose is off on both the root menu and the submenu between press and release, so
            // a click toggles without closing the menu.
            toolStripItem.MouseDown += (sender, e) =>
            {
                contextMenuStrip.AutoClose = false;
                columnFreezingToolStripMenuItem.DropDown.AutoClose = false;
            };

            toolStripItem.MouseUp += (sender, e) =>
            {
                contextMenuStrip.AutoClose = true;
                columnFreezingToolStripMenuItem.DropDown.AutoClose = true;
            };

            toolStripItem.Click += (sender, e) =>
            {
                // Checked is flipped by hand because this item does not set CheckOnClick.
                bool newState = !toolStripItem.Checked;
                toolStripItem.Checked = newState;
                column.Frozen = newState;

                // Every entry is re-read from its column afterwards, since changing Frozen on one
                // grid column can change it on others; each entry here is a ToolStripMenuItem with
                // its column in Tag.
                foreach (ToolStripMenuItem item in dropDownItems)
                {
                    var dataGridViewColumn = (DataGridViewColumn) item.Tag;
                    item.Checked = dataGridViewColumn.Frozen;
                }
            };

            dropDownItems.Add(toolStripItem);
        }


        /// <summary>
        /// Adds a submenu entry that shows or hides one grid column and keeps the last visible
        /// column from being hidden.
        /// </summary>
        private void MakeToggleVisibleStripItem(DataGridViewColumn column, ToolStripItemCollection dropDownItems)
        {
            var toolStripItem = new ToolStripMenuItem(column.HeaderText)
            {
                CheckOnClick = true,
                Checked = column.Visible
            };

            toolStripItem.MouseDown += (sender, e) =>
            {
                contextMenuStrip.AutoClose = false;
                columnVisibilityToolStripMenuItem.DropDown.AutoClose = false;
            };

            toolStripItem.MouseUp += (sender, e) =>
            {
                contextMenuStrip.AutoClose = true;
                columnVisibilityToolStripMenuItem.DropDown.AutoClose = true;
            };

            toolStripItem.Click += (sender, e) =>
            {
                // CheckOnClick has already flipped Checked when Click runs, so it holds the
                // requested state.
                bool newState = toolStripItem.Checked;
                column.Visible = newState;
                if (!newState)
                {
                    // A hidden column is also unfrozen.
                    column.Frozen = false;
                }
                // Take(2) is enough to tell none, one or several checked entries. E.g. with A and
                // B shown, hiding B leaves [A], so A is disabled; showing C then gives [A, C] and
                // both are enabled.
                var checkables = dropDownItems.Cast<ToolStripMenuItem>().Where(x => x.Checked).Take(2).ToArray();
                // If no entry is left checked, the click is undone and the column shown again.
                if (checkables.Length == 0)
                {
                    toolStripItem.Checked = true;
                    column.Visible = true;
                    checkables = new[] { toolStripItem };
                }
                bool canDisableItem = checkables.Length != 1;
                checkables[0].Enabled = canDisableItem;
                if (canDisableItem)
                    checkables[1].Enabled = true;
            };

            dropDownItems.Add(toolStripItem);
        }

        /// <summary>
        /// Removes the last saved criterion row, which sits just above the trailing blank input;
        /// e.g. with items [c0, c1, blank, separator] the separator is at 3, num is 2 and c1 at
        /// index 1 goes. With only [blank, separator] num is 0 and nothing is removed.
        /// </summary>
        private void deleteLastFilterCriterionToolStripMenuItem_Click(object sender, EventArgs e)
        {
            ToolStripItemCollection items = this.contextMenuStrip.Items;
            int num = items.IndexOf(this.afterFilterCriteriaToolStripSeparator) - 1;
            if (num != 0)
            {
                items.RemoveAt(num - 1);
            }
            // num 1 means the removed row was the only criterion, so only the blank input remains
            // and deleting is disabled.
            if (num == 1)
            {
                this.deleteLastFilterCriterionToolStripMenuItem.Enabled = false;
                this.applyFilterCriteriaToolStripMenuItem.Enabled = true;
            }
        }

        /// <summary>
        /// Drops every criterion for this column, reapplies the list's filter and sets the header
        /// marker from what the list then reports for the property.
        /// </summary>
        private void removeFiltersToolStripMenuItem_Click(object sender, EventArgs e)
        {
            _underlyingSource.RemoveFilter(_column.PropertyName);
            _underlyingSource.ApplyFilter();
            if (_underlyingSource.PropertyIsFiltered(_column.PropertyName))
            {
                _column.Filtered = true;
            }
            else
            {
                _column.Filtered = false;
            }
        }

        /// <summary>
        /// Rebuilds this column's filter from the menu: the old criteria are removed, then each
        /// input's criterion is added in menu order, skipping inputs that have none, such as the
        /// blank last row.
        /// </summary>
        private void applyFilterCriteriaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // Read before RemoveFilter and written back afterwards, so the include-empty choice
            // carries across the rebuild whatever RemoveFilter does to it.
            bool includeNullValues = _underlyingSource.GetIncludeNullValues(_column.PropertyName);
            _underlyingSource.RemoveFilter(_column.PropertyName);
            foreach (IFilterControl filterControl in this.contextMenuStrip.Items.OfType<IFilterControl>())
            {
                if (filterControl.Criterion != null)
                {
                    _underlyingSource.AddFilter(_column.PropertyName, filterControl.Criterion);
                }
            }
            _underlyingSource.SetIncludeNullValues(_column.PropertyName, includeNullValues);
            // The header then shows the marker only when the list reports a filter on this
            // property.
            _underlyingSource.ApplyFilter();
            if (this._underlyingSource.PropertyIsFiltered(_column.PropertyName))
            {
                this._column.Filtered = true;
                return;
            }
            this._column.Filtered = false;
        }

        private void FilterContextMenu_Load(object sender, EventArgs e)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Toggles including of empty or NULL values with the property criterion.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void includeEmptyValuesToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
        {
            // Changes the stored setting at once but does not call ApplyFilter, so it takes effect
            // on the next apply or remove.
            this._underlyingSource.SetIncludeNullValues(_column.PropertyName, includeEmptyValuesToolStripMenuItem.Checked);
        }


        /// <summary>
        /// When clicking on a context menu item which triggers toggling of a property (checkbox), do not close the 
        /// root context menu.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void includeEmptyValuesToolStripMenuItem_MouseDown(object sender, MouseEventArgs e)
        {
            disableContextMenuRootAutoClose(sender, e);
        }


        /// <summary>
        /// Restores root context menu closing.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void includeEmptyValuesToolStripMenuItem_MouseUp(object sender, MouseEventArgs e)
        {
            enableContextMenuRootAutoClose(sender, e);
        }


        /// <summary>
        /// When clicking on a context menu item which triggers a filter criterion deletion, don't close the 
        /// root context menu.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void deleteLastFilterCriterionToolStripMenuItem_MouseDown(object sender, MouseEventArgs e)
        {
            disableContextMenuRootAutoClose(sender, e);
        }

        /// <summary>
        /// Restores context menu closing.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void deleteLastFilterCriterionToolStripMenuItem_MouseUp(object sender, MouseEventArgs e)
        {
            enableContextMenuRootAutoClose(sender, e);
        }

        /// <summary>
        /// components owns contextMenuStrip, so disposing it also disposes the menu.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The separator is added first so criterion inputs go above it; Delete and Apply start
        /// disabled, and Include Empty Values stays hidden until a Nullable column shows it.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.contextMenuStrip = new ContextMenuStrip(this.components);
            this.afterFilterCriteriaToolStripSeparator = new ToolStripSeparator();
            this.deleteLastFilterCriterionToolStripMenuItem = new ToolStripMenuItem();
            this.includeEmptyValuesToolStripMenuItem = new ToolStripMenuItem();
            this.removeFiltersToolStripMenuItem = new ToolStripMenuItem();
            this.applyFilterCriteriaToolStripMenuItem = new ToolStripMenuItem();
            this.afterFilterToolStripSeparator = new ToolStripSeparator();
            this.columnFreezingToolStripMenuItem = new ToolStripMenuItem();
            this.columnVisibilityToolStripMenuItem = new ToolStripMenuItem();
            this.contextMenuStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuStrip
            // 
            this.contextMenuStrip.Items.AddRange(new ToolStripItem[] {
                this.afterFilterCriteriaToolStripSeparator,
                this.deleteLastFilterCriterionToolStripMenuItem,
                this.includeEmptyValuesToolStripMenuItem,
                this.removeFiltersToolStripMenuItem,
                this.applyFilterCriteriaToolStripMenuItem,
                this.afterFilterToolStripSeparator,
                this.columnFreezingToolStripMenuItem,
                this.columnVisibilityToolStripMenuItem});
            this.contextMenuStrip.Name = "contextMenuStrip";
            this.contextMenuStrip.ShowCheckMargin = true;
            this.contextMenuStrip.ShowImageMargin = false;
            this.contextMenuStrip.Size = new Size(210, 170);
            // 
            // afterFilterCriteriaToolStripSeparator
            // 
            this.afterFilterCriteriaToolStripSeparator.Name = "afterFilterCriteriaToolStripSeparator";
            this.afterFilterCriteriaToolStripSeparator.Size = new Size(206, 6);
            // 
            // deleteLastFilterCriterionToolStripMenuItem
            // 
            this.deleteLastFilterCriterionToolStripMenuItem.Enabled = false;
            this.deleteLastFilterCriterionToolStripMenuItem.Name = "deleteLastFilterCriterionToolStripMenuItem";
            this.deleteLastFilterCriterionToolStripMenuItem.Size = new Size(209, 22);
            this.deleteLastFilterCriterionToolStripMenuItem.Text = "Delete Last Filter Criterion";
            this.deleteLastFilterCriterionToolStripMenuItem.Click += new EventHandler(this.deleteLastFilterCriterionToolStripMenuItem_Click);
            this.deleteLastFilterCriterionToolStripMenuItem.MouseDown += new MouseEventHandler(this.deleteLastFilterCriterionToolStripMenuItem_MouseDown);
            this.deleteLastFilterCriterionToolStripMenuItem.MouseUp += new MouseEventHandler(this.deleteLastFilterCriterionToolStripMenuItem_MouseUp);
            // 
            // includeEmptyValuesToolStripMenuItem
            // 
            this.includeEmptyValuesToolStripMenuItem.CheckOnClick = true;
            this.includeEmptyValuesToolStripMenuItem.Name = "includeEmptyValuesToolStripMenuItem";
            this.includeEmptyValuesToolStripMenuItem.Size = new Size(209, 22);
            this.includeEmptyValuesToolStripMenuItem.Text = "Include Empty Values";
            this.includeEmptyValuesToolStripMenuItem.Visible = false;
            this.includeEmptyValuesToolStripMenuItem.CheckedChanged += new EventHandler(this.includeEmptyValuesToolStripMenuItem_CheckedChanged);
            this.includeEmptyValuesToolStripMenuItem.MouseDown += new MouseEventHandler(this.includeEmptyValuesToolStripMenuItem_MouseDown);
            this.includeEmptyValuesToolStripMenuItem.MouseUp += new MouseEventHandler(this.includeEmptyValuesToolStripMenuItem_MouseUp);
            // 
            // removeFiltersToolStripMenuItem
            // 
            this.removeFiltersToolStripMenuItem.Name = "removeFiltersToolStripMenuItem";
            this.removeFiltersToolStripMenuItem.Size = new Size(209, 22);
            this.removeFiltersToolStripMenuItem.Text = "Remove Filters";
            this.removeFiltersToolStripMenuItem.Click += new EventHandler(this.removeFiltersToolStripMenuItem_Click);
            // 
            // applyFilterCriteriaToolStripMenuItem
            // 
            this.applyFilterCriteriaToolStripMenuItem.Enabled = false;
            this.applyFilterCriteriaToolStripMenuItem.Name = "applyFilterCriteriaToolStripMenuItem";
            this.applyFilterCriteriaToolStripMenuItem.Size = new Size(209, 22);
            this.applyFilterCriteriaToolStripMenuItem.Text = "Apply Filter Criteria";
            this.applyFilterCriteriaToolStripMenuItem.Click += new EventHandler(this.applyFilterCriteriaToolStripMenuItem_Click);
            // 
            // afterFilterToolStripSeparator
            // 
            this.afterFilterToolStripSeparator.Name = "afterFilterToolStripSeparator";
            this.afterFilterToolStripSeparator.Size = new Size(206, 6);
            // 
            // columnFreezingToolStripMenuItem
            // 
            this.columnFreezingToolStripMenuItem.Name = "columnFreezingToolStripMenuItem";
            this.columnFreezingToolStripMenuItem.Size = new Size(209, 22);
            this.columnFreezingToolStripMenuItem.Text = "Column Freezing";
            // 
            // columnVisibilityToolStripMenuItem
            // 
            this.columnVisibilityToolStripMenuItem.Name = "columnVisibilityToolStripMenuItem";
            this.columnVisibilityToolStripMenuItem.Size = new Size(209, 22);
            this.columnVisibilityToolStripMenuItem.Text = "Column Visibility";
            // 
            // FilterContextMenu
            // 
            this.ContextMenuStrip = this.contextMenuStrip;
            this.Name = "FilterContextMenu";
            this.Size = new Size(1001, 150);
            this.Load += new EventHandler(this.FilterContextMenu_Load);
            this.contextMenuStrip.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
