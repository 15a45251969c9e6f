/*
 * Keeps a bindable list of reference-type items that shows only the items passing a compiled
 * filter, while still holding every item added. Each item goes into a full list, then into either
 * a visible inner list or a hidden set, chosen by a predicate compiled from per-property criteria
 * and an optional whole-item delegate. Change events from the inner lists are passed on to bound
 * views with reversed indexes, so the last item stored appears first. Item changes move items
 * between visible and hidden as they start or stop passing. Filter edits take effect only when
 * ApplyFilter rebuilds the predicate and re-sorts the full list into the two sides, and sorting
 * reorders just the visible items.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Security;
using System.Linq.Expressions;
using BRINENOR.GK3.Controls.Filtering;
using BRINENOR.GK3.Event;

namespace BRINENOR.GK3
{
        /// <summary>
        /// Positions seen from outside go through FlipIndex, so indexers, IndexOf, RemoveAt and
        /// forwarded ListChanged events use reversed positions, while enumeration, CopyTo and Find
        /// use stored order.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
        class SuperBindingList<T> : IList<T>, IBindingList, IRaiseItemChangedEvents where T : class
        {
                /// <summary>
                /// Comparers are cached by property type rather than by property. ApplySortCore
                /// reassigns the descriptor and inner comparer on each sort, so two properties of
                /// the same type share one instance.
                /// </summary>
                readonly Dictionary<Type, PropertyComparer<T>> _comparers;

                /// <summary>
                /// Sort state reported through IsSorted, SortDirection and SortProperty; set by
                /// ApplySortCore and reset by RemoveSortCore.
                /// </summary>
                bool _isSorted;
                ListSortDirection _listSortDirection;
                PropertyDescriptor _propertyDescriptor;

                /// <summary>
                /// One entry per property name. Criteria inside an entry are ORed, and
                /// BuildFilterFunc ANDs the entries; SetFilterList can replace the whole list, so
                /// it is not readonly.
                /// </summary>
                List<PropertyFilterList> _filterLists;

                /// <summary>
                /// Every item added, in arrival order, whether shown or hidden; ApplyFilter
                /// re-sorts the two sides from this list.
                /// </summary>
                readonly BindingList<T> _fullList;
                /// <summary>
                /// Items that passed the predicate. Every index seen outside is reversed by
                /// FlipIndex, so outside index 0 is its last element.
                /// </summary>
                readonly BindingListWithRemoving<T> _filteredInList;
                /// <summary>
                /// Items that failed the predicate, built here with a reference-equality comparer
                /// and replaced as a whole by ApplyFilter.
                /// </summary>
                HashSet<T> _filteredOutSet;

                readonly Func<T, bool> _noFilter;
                /// <summary>
                /// Compiled predicate; null until the first insert or item change calls
                /// BuildFilterFunc, after which only ApplyFilter rebuilds it, so filter edits made
                /// in between are not seen.
                /// </summary>
                Func<T, bool> _gauntlet;

                /// <summary>
                /// Public instance properties of T by name, used by BuildFilterFuncPart to turn a
                /// filter's property name into a property access.
                /// </summary>
                readonly Dictionary<string, PropertyInfo> _propsDict;

                /// <summary>
                /// Optional whole-item predicate ANDed ahead of the property filters.
                /// </summary>
                Func<T, bool> _universalFilterFunction;

	/// <summary>
	/// Reset carries index -1; the event is dropped when RaisesItemChangedEvents is false.
	/// </summary>
	public void ResetBindings() { this.FireListChanged(ListChangedType.Reset, -1); }

        // Fires the ListChanged event.
        public void ResetItem(int position) { this.FireListChanged(ListChangedType.ItemChanged, position); }


        // Helpers that check RaisesItemChangedEvents before firing.
        void FireListChanged(ListChangedType type, int index, PropertyDescriptor desc) { if ( ! this.RaisesItemChangedEvents ) return; this.OnListChanged(new ListChangedEventArgs(type, index, desc)); }
        void FireListChanged(ListChangedType type, int index) {if ( !this.RaisesItemChangedEvents ) return; this.OnListChanged(new ListChangedEventArgs(type, index)); }

        // IBindingList methods to avoid collision with the local Find method.
        int IBindingList.Find(PropertyDescriptor prop, object key) { return this.FindCore(prop, key); }
        /// <summary>
        /// Calls through the IBindingList interface end here and throw; the public Find further
        /// down forwards to the inner list instead.
        /// </summary>
        protected virtual int FindCore(PropertyDescriptor prop, object key) { throw new NotSupportedException(); }

        /// <summary>
        /// Index hints from IBindingList are accepted and ignored.
        /// </summary>
        void IBindingList.AddIndex(PropertyDescriptor prop) {}
        void IBindingList.RemoveIndex(PropertyDescriptor prop) {}

                /// <summary>
                /// Wires three handlers: deletions in the inner list are reported before they
                /// happen, so the item can also leave the full list; other inner changes are passed
                /// on with flipped indexes; item changes in the full list can bring hidden items
                /// back. _gauntlet stays null, so the first insert compiles it.
                /// </summary>
                public SuperBindingList()
                {
                        _filterLists = new List<PropertyFilterList>();
                        _fullList = new BindingList<T>();
                        _filteredInList = new BindingListWithRemoving<T>();

                        _filteredOutSet = new HashSet<T>(new ReferenceEqualityComparer<T>());

                        _noFilter = t => true;

                        // Only public instance properties can be filtered; an unknown name in a
                        // filter list fails later in BuildFilterFuncPart with a
                        // KeyNotFoundException from this dictionary.
                        _propsDict = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance).ToDictionary(x => x.Name, x => x);

                        // Must be true for any ListChanged to reach bound views, since both
                        // FireListChanged helpers return early otherwise.
                        RaisesItemChangedEvents = true;
                        _comparers = new Dictionary<Type, PropertyComparer<T>>();

                        _filteredInList.BeforeRemove += FilteredList_BeforeRemove;
                        _filteredInList.ListChanged += FilteredList_ListChanged;
                        _fullList.ListChanged += FullList_ListChanged;
                }

                /// <summary>
                /// Stored only; the compiled predicate picks it up at the next ApplyFilter.
                /// </summary>
                public Func<T, bool> UniversalFilter
                {
                        get { return _universalFilterFunction; }
                        set
                        {
                                // BuildFilterFunc inlines the delegate as one call to its Target
                                // and Method, so a multicast delegate would shrink to a single
                                // method; it is refused here instead. Null clears the filter.
                                if (value != null && value.GetInvocationList().Length > 1)
                                {
                                        throw new ArgumentException("Cannot multicast", "value");
                                }
                                _universalFilterFunction = value;
                        }
                }

                /// <summary>
                /// Builds the test for one property. Example: a string property with criteria A and
                /// B and IncludeNullValues set gives a block that stores (object)t.Prop in a
                /// temporary and evaluates tmp == null || (A.Accepts(tmp) || B.Accepts(tmp)).
                /// Returns null when the list has no criteria and no null check, which callers
                /// treat as no condition.
                /// </summary>
                Expression BuildFilterFuncPart(ParameterExpression parameterExpr, PropertyFilterList filterList)
                {
                        PropertyInfo prop = _propsDict[filterList.PropertyName];
                        MemberExpression fieldAccessExpr = Expression.Property(parameterExpr, prop);

                        // The property is read once into this object-typed temporary, so every
                        // criterion and the null check see the same boxed value.
                        var tmpVarExpr = Expression.Variable(typeof(object));

                        Expression condCheckingNull = null;
                        if (filterList.IncludeNullValues)
                        {
                                // A null check is added only where the property type can hold
                                // null: reference types and Nullable<>. Boxing an empty Nullable<>
                                // gives null, so the check catches those too.
                                if (!prop.PropertyType.IsValueType || Nullable.GetUnderlyingType(prop.PropertyType) != null)
                                {
                                        condCheckingNull = Expression.ReferenceEqual(tmpVarExpr, Expression.Constant(null));
                                }
                        }

                        Expression chainedConditions;
                        if (filterList.Items.Count > 0)
                        {
                                // Each criterion object is embedded as a constant, and its Accepts
                                // method is called with the temporary.
                                var orExprs = from item in filterList.Items
                                              select (Expression)Expression.Call(Expression.Constant(item), typeof(IFilterCriterion).GetMethod("Accepts"), tmpVarExpr);

                                // The sequence is non-empty here, so Aggregate has a first
                                // element; the OR chain stops at the first criterion that accepts.
                                chainedConditions = orExprs.Aggregate(AggregateFilters);

                                if (condCheckingNull != null)
                                {
                                        chainedConditions = Expression.OrElse(condCheckingNull, chainedConditions);
                                }
                        }
                        else
                        {
                                if (condCheckingNull != null)
                                {
                                        chainedConditions = condCheckingNull;
                                }
                                else
                                {
                                        // No criteria and no null check: this property adds
                                        // nothing, and the caller's aggregator skips null parts.
                                        return null;
                                }
                        }
                        // The block declares the temporary, assigns it, and yields its last
                        // expression, the boolean condition, as its value.
                        return Expression.Block(SingleElement.For(tmpVarExpr), Expression.Assign(tmpVarExpr, Expression.Convert(fieldAccessExpr, typeof(object))), chainedConditions);
                }

                /// <summary>
                /// Joins two conditions with OrElse, passing either one through unchanged when the
                /// other is null.
                /// </summary>
                static Expression AggregateFilters(Expression accumulate, Expression next)
                {
                        if (accumulate == null)
                                return next;
                        if (next == null)
                                return accumulate;
                        return Expression.OrElse(accumulate, next);
                }

                // this how the custom filtering works, and all of the interesting work
                // starts here
                void BuildFilterFunc()
                {
                        // With nothing configured, the accept-all delegate is used and nothing is
                        // compiled.
                        if (_filterLists.Count == 0 && _universalFilterFunction == null)
                        {
                                _gauntlet = _noFilter;
                                return;
                        }

                        // every loop through all our business objects depends on this method being efficient
                        // the following tricks are used:
                        // -build he lamda expression just once, then save the compile results
                        // as _gauntlet member.

                        // the lambda built here will effectivley be of the form t => t.prop1 == "111" && t.prop2 == "222" ...

                        // get each of our filter statements (filterlists) and "And" them
                        // all together. This will result in 1 huge comparison
                        Expression lambdaExpression = null;

                        // One parameter is shared by every part, so they all test the same item.
                        ParameterExpression paramExpr = Expression.Parameter(typeof(T));

                        if (_filterLists.Count != 0)
                        {
                                // Null parts are skipped. If every part is null, lambdaExpression
                                // stays null and, without a universal filter, _gauntlet falls back
                                // to _noFilter. Example: two properties that both have criteria
                                // give part1 && part2.
                                lambdaExpression = (from x in _filterLists select BuildFilterFuncPart(paramExpr, x)).Aggregate((Expression acc, Expression next) =>
                                {
                                        if (acc == null)
                                                return next;
                                        if (next == null)
                                                return acc;
                                        return Expression.AndAlso(acc, next);
                                });
                        }

                        if (_universalFilterFunction != null)
                        {
                                // A static method has no Target, so a null instance is passed to
                                // Expression.Call; otherwise the delegate's Target object is
                                // embedded as a constant.
                                var universalFilterExpr = Expression.Call(_universalFilterFunction.Target == null ? null : Expression.Constant(_universalFilterFunction.Target), _universalFilterFunction.Method, paramExpr);
                                if (lambdaExpression != null)
                                {
                                        // The universal filter comes first, so property criteria
                                        // run only for items it accepts.
                                        lambdaExpression = Expression.AndAlso(universalFilterExpr, lambdaExpression);
                                }
                                else
                                {
                                        lambdaExpression = universalFilterExpr;
                                }
                        }

                        // Construct the lambda expression using the And conditions built above
                        _gauntlet = lambdaExpression != null ? Expression.Lambda<Func<T, bool>>(lambdaExpression, paramExpr).Compile() : _noFilter;
                }

                /// <summary>
                /// Returns the live list, not a copy; edits made through it change visibility only
                /// at the next ApplyFilter.
                /// </summary>
                public List<PropertyFilterList> GetFilterList()
                {
                        return _filterLists;
                }

                /// <summary>
                /// Replaces the filter lists by reference; takes effect at the next ApplyFilter.
                /// </summary>
                public void SetFilterList(List<PropertyFilterList> list)
                {
                        _filterLists = list;
                }

                /// <summary>
                /// The index argument is not used. The item is added to the full list unless
                /// already present by Equals, then placed on the visible or hidden side by the
                /// current predicate, which is compiled first if needed. Appending to the inner
                /// list raises ItemAdded at its last index, which FlipIndex turns into 0, so new
                /// visible items appear at the top of the view.
                /// </summary>
                protected void InsertItem(int index, T item)
                {
                        if (!_fullList.Contains(item))
                        {
                                _fullList.Add(item);
                        }

                        if (_gauntlet == null)
                        {
                                BuildFilterFunc();
                        }

                        if (_gauntlet(item))
                        {
                                _filteredInList.Add(item);
                        }
                        else
                        {
                                _filteredOutSet.Add(item);
                        }
                }

                /// <summary>
                /// Runs before an inner removal, while the index is still valid, so the item can be
                /// read and dropped from the full list. The notice uses the flipped index computed
                /// with the item still counted.
                /// </summary>
                void FilteredList_BeforeRemove(object sender, ListChangedEventArgs e)
                {
                        if (e.ListChangedType == ListChangedType.ItemDeleted)
                        {
                                // Removing from the full list raises only ItemDeleted there, which
                                // FullList_ListChanged ignores.
                                _fullList.Remove(_filteredInList[e.NewIndex]);
                                FireListChanged(e.ListChangedType, FlipIndex(e.NewIndex), e.PropertyDescriptor);
                        }
                }

                void FilteredList_ListChanged(object sender, ListChangedEventArgs e)
                {
                        // A removal is told before it happens, while its index still holds.
                        if (e.ListChangedType == ListChangedType.ItemDeleted)
                        {
                                return;
                        }
                        if (e.ListChangedType != ListChangedType.ItemChanged)
                        {
                                // Adds, moves and resets are passed on with flipped indexes; a
                                // reset carries -1, which FlipIndex maps to Count.
                                FireListChanged(e.ListChangedType, FlipIndex(e.NewIndex), e.PropertyDescriptor);
                        }
                        else
                        {
                                // On ItemChanged, the visible item is tested again with the
                                // current predicate.
                                if (_gauntlet == null)
                                {
                                        BuildFilterFunc();
                                }
                                T t = _filteredInList[e.NewIndex];
                                if (_gauntlet(t))
                                {
                                        if (RaisesItemChangedEvents)
                                        {
                                                FireListChanged(e.ListChangedType, FlipIndex(e.NewIndex), e.PropertyDescriptor);
                                        }
                                }
                                else
                                {
                                        // Detach the BeforeRemove handler so this removal only
                                        // hides the item. If the handler stayed attached, the item
                                        // would also be dropped from _fullList, as if the user
                                        // had removed it. The view is told of the hiding first.
                                        FireListChanged(ListChangedType.ItemDeleted, FlipIndex(e.NewIndex), null);
                                        // The ItemDeleted above was fired before this removal so
                                        // that FlipIndex still counts the item: with 4 visible
                                        // items and stored index 1 the view index is 2, while
                                        // after removal a count of 3 would give 1.
                                        _filteredInList.BeforeRemove -= FilteredList_BeforeRemove;
                                        _filteredInList.Remove(t);
                                        _filteredInList.BeforeRemove += FilteredList_BeforeRemove;

                                        // Recorded as hidden so that FullList_ListChanged can
                                        // bring it back when a later change makes it pass. The
                                        // event args hold no newly shown items and this one newly
                                        // hidden item.
                                        _filteredOutSet.Add(t);
                                        OnFilteredItemsChanged(new FilteredItemsChangedEventArgs(new ArrayList(), ArrayList.Adapter(new [] {t})));
                                }
                        }
                }

                /// <summary>
                /// Only item changes matter here; adds and removals in the full list are ignored.
                /// Visible items also sit in the inner list and are handled by
                /// FilteredList_ListChanged, so this handler only brings hidden items back.
                /// </summary>
                void FullList_ListChanged(object sender, ListChangedEventArgs e)
                {
                        if (e.ListChangedType != ListChangedType.ItemChanged)
                        {
                                return;
                        }

                        if (_gauntlet == null)
                        {
                                BuildFilterFunc();
                        }
                        T t = _fullList[e.NewIndex];
                        if (_filteredOutSet.Contains(t) && _gauntlet(t))
                        {
                                // Appended at the inner end, which is index 0 in the view; the
                                // inner ItemAdded is passed on by FilteredList_ListChanged. The
                                // item is not placed by any current sort.
                                _filteredInList.Insert(_filteredInList.Count, t);
                                _filteredOutSet.Remove(t);
                                // The args carry this item as newly shown and nothing as newly
                                // hidden.
                                OnFilteredItemsChanged(new FilteredItemsChangedEventArgs(ArrayList.Adapter(new [] { t }), new ArrayList()));
                        }
                }

                /// <summary>
                /// Groups criteria by property name so they are ORed together. The name is not
                /// checked against T until the predicate is built, and the change takes effect at
                /// the next ApplyFilter.
                /// </summary>
                public void AddFilter(string propertyName, IFilterCriterion criterion)
                {
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName);
                        if (filterList == null)
                        {
                                _filterLists.Add(new PropertyFilterList(propertyName, criterion));
                        }
                        else
                        {
                                filterList.Add(criterion);
                        }
                }

                public void RemoveFilter(string propertyName, IFilterCriterion criterion)
                {
                        // Only the list for that property that holds this criterion is changed; if
                        // none does, nothing happens.
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName && x.Items.Contains(criterion));
                        if (filterList == null)
                        {
                                return;
                        }

                        filterList.Remove(criterion);

                        // An emptied list is dropped; if it were kept, it would still add a
                        // null-only test when IncludeNullValues is set.
                        if (filterList.Items.Count == 0)
                        {
                                _filterLists.Remove(filterList);
                        }
                }

                /// <summary>
                /// Drops every criterion and the null setting for the property in one step.
                /// </summary>
                public void RemoveFilter(string propertyName)
                {
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName);
                        if (filterList == null)
                        {
                                return;
                        }

                        _filterLists.Remove(filterList);
                }

                /// <summary>
                /// Takes effect at the next ApplyFilter, for a property that is filtered.
                /// </summary>
                public void SetIncludeNullValues(string propertyName, bool val)
                {
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName);
                        if (filterList != null)
                        {
                                filterList.IncludeNullValues = val;
                        }
                }

                public bool GetIncludeNullValues(string propertyName)
                {
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName);
                        // False when the property has no filter list.
                        return filterList != null && filterList.IncludeNullValues;
                }

                public bool PropertyIsFiltered(string propertyName)
                {
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName);
                        return filterList != null;
                }

                public IEnumerable<IFilterCriterion> GetFilterCriteria(string propertyName)
                {
                        PropertyFilterList filterList = _filterLists.FirstOrDefault(x => x.PropertyName == propertyName);
                        // Gives null, not an empty sequence, when the property is not filtered.
                        return filterList != null ? filterList.Items : null;
                }

                /// <summary>
                /// Leaves the universal filter in place; visibility changes at the next
                /// ApplyFilter.
                /// </summary>
                public void ClearFilters()
                {
                        _filterLists.Clear();
                }

                /// <summary>
                /// Recompiles the predicate, re-sorts every full-list item into visible and hidden,
                /// then resets bound views. Each item is checked against the previous hidden set:
                /// hidden and now passing counts as newly shown, not hidden and now failing counts
                /// as newly hidden. Example: with hidden {a}, if a now passes and b now fails,
                /// shown is [a] and hidden is [b].
                /// </summary>
                public void ApplyFilter()
                {
                        // Nothing to do when no filter is set and nothing is hidden, shown by the
                        // full and visible counts matching.
                        if (_filterLists.Count == 0 && _fullList.Count == Count && _universalFilterFunction == null)
                        {
                                // if no filters are applied - dont do anything!
                                return;
                        }

                        ArrayList prevSet = new ArrayList();
                        ArrayList newSet = new ArrayList();

                        // The old hidden set is kept only to work out the shown and hidden
                        // differences below.
                        HashSet<T> oldFilterOut = _filteredOutSet;

                        _filteredOutSet = new HashSet<T>();
                        _filteredInList.Clear();

                        // Handlers are detached while the list is refilled, so the per-item adds
                        // are not passed on; one ResetBindings below stands in for them.
                        _filteredInList.BeforeRemove -= FilteredList_BeforeRemove;
                        _filteredInList.ListChanged -= FilteredList_ListChanged;

                        BuildFilterFunc();

                        // Items are added in full-list order, so any sort order of the visible
                        // list is lost.
                        foreach (T t in _fullList)
                        {
                                if (_gauntlet(t))
                                {
                                        _filteredInList.Add(t);
                                        if (oldFilterOut.Contains(t))
                                        {
                                                newSet.Add(t);
                                        }
                                }
                                else
                                {
                                        _filteredOutSet.Add(t);
                                        if (!oldFilterOut.Contains(t))
                                        {
                                                prevSet.Add(t);
                                        }
                                }
                        }

                        _filteredInList.BeforeRemove += FilteredList_BeforeRemove;
                        _filteredInList.ListChanged += FilteredList_ListChanged;
                        
                        ResetBindings();

                        // FilteredItemsChanged is raised only when some item changed sides; its
                        // first argument holds the shown items and its second the hidden ones.
                        if (prevSet.Count + newSet.Count > 0)
                        {
                                OnFilteredItemsChanged(new FilteredItemsChangedEventArgs(newSet, prevSet));
                        }
                }

                /// <summary>
                /// Sorts only the visible items; hidden ones keep their full-list order. A
                /// NeedsComparer handler can supply the comparer through the event args; otherwise
                /// the cached comparer's default is used.
                /// </summary>
                protected void ApplySortCore(PropertyDescriptor property, ListSortDirection direction)
                {
                        List<T> items = _filteredInList.ToList();
                        Type propertyType = property.PropertyType;
                        PropertyComparer<T> comparer;

                        if (!_comparers.TryGetValue(propertyType, out comparer))
                        {
                                comparer = new PropertyComparer<T>(property);
                                _comparers.Add(propertyType, comparer);
                        }

                        ComparerEventArgs e = new ComparerEventArgs(property);
                        ComparerEventHandler needsComparer = NeedsComparer;
                        if (needsComparer != null)
                        {
                                needsComparer(this, e);
                        }

                        comparer.PropertyDescriptor = property;
                        // A comparer set by a handler wins; the cached comparer keeps the last
                        // property and comparer given to it.
                        comparer.Comparer = e.Comparer ?? comparer.GetDefaultComparer();

                        // apply the sort direction
                        IComparer<T> applyComparer = direction == ListSortDirection.Ascending ? new NegateComparer<T>(comparer) : (IComparer<T>)comparer;
                        // Ascending wraps the property comparer in NegateComparer, and descending
                        // uses it directly; every index-based access then reads the stored order
                        // back reversed through FlipIndex.
                        items.Sort(applyComparer);

                        // ListChanged is detached while the inner list is refilled, so no per-item
                        // notices reach the view; ResetBindings reports the new order once.
                        _filteredInList.ListChanged -= FilteredList_ListChanged;
                        _filteredInList.Clear();
                        foreach (T t in items)
                        {
                                _filteredInList.Add(t);
                        }
                        _filteredInList.ListChanged += FilteredList_ListChanged;

                        // sets properties on the sort itself
                        _propertyDescriptor = property;
                        _listSortDirection = direction;
                        _isSorted = true;

                        ResetBindings();
                }

                /// <summary>
                /// Clears the sort state only: items keep their current order and no ListChanged is
                /// raised.
                /// </summary>
                protected void RemoveSortCore()
                {
                        _isSorted = false;
                        _propertyDescriptor = null;
                        _listSortDirection = ListSortDirection.Ascending;
                }

                /// <summary>
                /// Raised on each sort before the comparer is chosen, so a handler can put a
                /// comparer for the property into the args.
                /// </summary>
                public event ComparerEventHandler NeedsComparer;

                /// <summary>
                /// Reports items that moved between shown and hidden, from ApplyFilter and from
                /// item changes.
                /// </summary>
                public event FilteredItemsChangedEventHandler FilteredItemsChanged;
                void OnFilteredItemsChanged(FilteredItemsChangedEventArgs e)
                {
                        // Copied to a local so that the null check and the call use the same
                        // delegate.
                        FilteredItemsChangedEventHandler tmp = FilteredItemsChanged;
                        if (tmp != null)
                        {
                                tmp(this, e);
                        }
                }

                /// <summary>
                /// Empty; index hints are not used.
                /// </summary>
                public void AddIndex(PropertyDescriptor property) {}

                object IBindingList.AddNew()
                {
                        // this allows users to click to add a new blank row to the bottom of a table.
                        // this list doesnt support that.
                        throw new NotSupportedException();
                }

                /// <summary>
                /// All three report false, so bound controls do not offer editing, adding or
                /// removing, although Add, Remove and RemoveAt still work when called.
                /// </summary>
                public bool AllowEdit { get { return false; } }

                public bool AllowNew { get { return false; } }

                public bool AllowRemove { get { return false; } }

                public void ApplySort(PropertyDescriptor property, ListSortDirection direction)
                {
                        ApplySortCore(property, direction);
                }

                /// <summary>
                /// Searches the visible list; the result is the stored position, not the flipped
                /// view index.
                /// </summary>
                public int Find(PropertyDescriptor property, object key)
                {
                        return ((IBindingList) _filteredInList).Find(property, key);
                }

                public bool IsSorted { get { return _isSorted; } }

                public event ListChangedEventHandler ListChanged;
                protected void OnListChanged(ListChangedEventArgs e)
                {
                        ListChangedEventHandler tmp = ListChanged;
                        if (tmp != null)
                        {
                                tmp(this, e);
                        }
                }

                // N/A for this implementation
                public void RemoveIndex(PropertyDescriptor property) {}

                public void RemoveSort()
                {
                        RemoveSortCore();
                }

                public ListSortDirection SortDirection { get { return _listSortDirection; } }

                public PropertyDescriptor SortProperty { get { return _propertyDescriptor; } }

                /// <summary>
                /// Change notification and searching follow the inner BindingList.
                /// </summary>
                public bool SupportsChangeNotification { get { return ((IBindingList) _filteredInList).SupportsChangeNotification; } }

                public bool SupportsSearching { get { return ((IBindingList) _filteredInList).SupportsSearching; } }

                public bool SupportsSorting { get { return true; } }

                /// <summary>
                /// The item may end up hidden; the return value is the visible count after the
                /// call, whichever side the item went to.
                /// </summary>
                public int Add(object value)
                {
                        InsertItem(_filteredInList.Count, (T)value);
                        return _filteredInList.Count;
                }

                /// <summary>
                /// Empties all three stores; the inner list's clear notice is passed on, while the
                /// full list's is ignored.
                /// </summary>
                public void Clear()
                {
                        _filteredInList.Clear();
                        _fullList.Clear();
                        _filteredOutSet.Clear();
                }

                /// <summary>
                /// Only visible items count, so a hidden item gives false.
                /// </summary>
                public bool Contains(object value)
                {
                        return _filteredInList.Contains((T)value);
                }

                public int IndexOf(object value)
                {
                        // The stored position is turned into a view index; -1 for a missing or
                        // hidden item stays -1.
                        int index = _filteredInList.IndexOf((T)value);
                        return index < 0 ? index : FlipIndex(index);
                }

                public void Insert(int index, object value)
                {
                        // The index is passed on, but InsertItem does not use it.
                        InsertItem(index, (T)value);
                }

                public bool IsFixedSize { get { return false; } }

                public bool IsReadOnly { get { return ((IList)_filteredInList).IsReadOnly; } }

                /// <summary>
                /// Removal goes through the inner list, whose BeforeRemove handler also drops the
                /// item from the full list and notifies the view. A hidden item is not in the inner
                /// list and stays where it is.
                /// </summary>
                public void Remove(object value)
                {
                        _filteredInList.Remove((T)value);
                }

                public void RemoveAt(int index)
                {
                        // The view index is flipped to the stored position before removal.
                        _filteredInList.RemoveAt(FlipIndex(index));
                }

                /// <summary>
                /// Reads and writes go through FlipIndex, so index 0 is the last stored visible
                /// item.
                /// </summary>
                public T this[int index]
                {
                        get { return _filteredInList[FlipIndex(index)]; }
                        set { _filteredInList[FlipIndex(index)] = value; }
                }

                object IList.this[int index]
                {
                        get { return _filteredInList[FlipIndex(index)]; }
                        set { _filteredInList[FlipIndex(index)] = (T)value; }
                }

                /// <summary>
                /// Maps between view and stored positions by counting from the end. Example: with 5
                /// visible items, index 1 maps to 3 and index 4 to 0. Results below zero become 0,
                /// so index 7 with 5 items, or any index on an empty list, gives 0. Within range
                /// the mapping undoes itself, so the same method converts both ways.
                /// </summary>
                int FlipIndex(int index)
                {
                        int calcIndex = _filteredInList.Count - 1 - index;
                        if (calcIndex < 0)
                        {
                                calcIndex = 0;
                        }
                        return calcIndex;
                }

                public void CopyTo(Array array, int index)
                {
                        // Copies in stored order, the reverse of the indexer's order; the array
                        // must be a T[], or the cast throws InvalidCastException.
                        _filteredInList.CopyTo((T[])array, index);
                }

                public int Count { get { return _filteredInList.Count; } }

                public bool IsSynchronized { get { return ((ICollection)_filteredInList).IsSynchronized; } }

                public object SyncRoot { get { return ((ICollection)_filteredInList).SyncRoot; } }

                IEnumerator IEnumerable.GetEnumerator()
                {
                        return  _filteredInList.GetEnumerator();
                }

                /// <summary>
                /// Enumeration, like CopyTo, runs in stored order, the reverse of the indexer's
                /// order.
                /// </summary>
                public IEnumerator<T> GetEnumerator()
                {
                        return _filteredInList.GetEnumerator();
                }

                /// <summary>
                /// Gates every ListChanged this class raises.
                /// </summary>
                public bool RaisesItemChangedEvents { get; set; }

                public void Add(T item)
                {
                        Add((object) item);
                }

                public bool Contains(T item)
                {
                        return Contains((object) item);
                }

                public void CopyTo(T[] array, int arrayIndex)
                {
                        CopyTo((Array) array, arrayIndex);
                }

                public bool Remove(T item)
                {
                        Remove((object) item);
                        // Returns true whether or not the item was found.
                        return true;
                }

                public int IndexOf(T item)
                {
                        return IndexOf((object) item);
                }

                /// <summary>
                /// Typed insertion is refused, while the untyped IList.Insert adds through
                /// InsertItem.
                /// </summary>
                void IList<T>.Insert(int index, T item)
                {
                        throw new NotSupportedException();
                }
        }
}
