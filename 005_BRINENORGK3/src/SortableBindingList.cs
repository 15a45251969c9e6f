/*
 * Extends BindingList with sorting and searching by a property descriptor. ApplySortCore sorts the
 * backing List<T> in place with a PropertyComparer cached per property type. That comparer takes
 * its IComparer from NeedsComparer subscribers, falling back to the default comparer for the type.
 * The sort then records the property and direction and raises a Reset so bound views reread
 * everything. RemoveSortCore only clears the recorded state; items keep their sorted order.
 * FindCore scans linearly for the first element whose property value equals the key.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Security;
using BRINENOR.GK3.Event;

namespace BRINENOR.GK3 {
    /// <summary>
    /// Provides a generic collection that supports data binding.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    class SortableBindingList<T> : BindingList<T> {
        /// <summary>
        /// Keyed by property type, not by property, so two properties of the same type share one
        /// comparer object. ApplySortCore reassigns its descriptor and comparer on every sort.
        /// </summary>
        private readonly Dictionary<Type, PropertyComparer<T>> _comparers;
        private bool _isSorted;
        private ListSortDirection _listSortDirection;
        private PropertyDescriptor _propertyDescriptor;

        public SortableBindingList()
            : this(new List<T>()) {
        }

        public SortableBindingList(IEnumerable<T> enumeration)
            : this(new List<T>(enumeration)) {
        }

        /// <summary>
        /// Every public constructor passes a new List&lt;T&gt; here, and the base wraps it as
        /// Items, so the List&lt;T&gt; cast in ApplySortCore always holds.
        /// </summary>
        private SortableBindingList(IList<T> list)
            : base(list) {
            _comparers = new Dictionary<Type, PropertyComparer<T>>();
        }

        protected override bool SupportsSortingCore {
            get {
                return true;
            }
        }

        protected override bool IsSortedCore {
            get {
                return _isSorted;
            }
        }

        protected override PropertyDescriptor SortPropertyCore {
            get {
                return _propertyDescriptor;
            }
        }

        protected override ListSortDirection SortDirectionCore {
            get {
                return _listSortDirection;
            }
        }

        protected override bool SupportsSearchingCore {
            get {
                return true;
            }
        }

        protected override void ApplySortCore(PropertyDescriptor property, ListSortDirection direction) {
            // Sorting the backing list directly bypasses BindingList's per-item notifications,
            // which is why a single Reset is raised afterwards.
            var items = (List<T>)Items;
            var type   = property.PropertyType;
            
            PropertyComparer<T> comparer;
            if (!_comparers.TryGetValue(type, out comparer)) {
                comparer = new PropertyComparer<T>(property);
                _comparers.Add(type, comparer);
            }
            comparer.PropertyDescriptor = property;
            comparer.Comparer = GetUserComparer(property) ?? comparer.GetDefaultComparer();

            IComparer<T> propertyComparer = comparer;
            if (direction == ListSortDirection.Descending) {
                propertyComparer = new NegateComparer<T>(propertyComparer);
            }
            // List.Sort is not stable, so elements with equal keys may change their relative
            // order.
            items.Sort(propertyComparer);

            _propertyDescriptor = property;
            _listSortDirection = direction;
            _isSorted = true;
            // A Reset with index -1 tells bound controls that the whole list may have changed.
            OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
        }

        protected override void RemoveSortCore() {
            _isSorted = false;
            // The base properties give BindingList's defaults, a null property and Ascending, so
            // the list reports as unsorted.
            _propertyDescriptor = base.SortPropertyCore;
            _listSortDirection = base.SortDirectionCore;
            OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
        }

        protected override int FindCore(PropertyDescriptor property, object key) {
            var count = Count;
            for (var i = 0; i < count; ++i) {
                var element = this[i];
                // object.Equals handles null on either side. The first matching index is returned,
                // or -1 when none matches, including for an empty list.
                if (object.Equals(property.GetValue(element), key)) {
                    return i;
                }
            }
            return -1;
        }

        public event ComparerEventHandler NeedsComparer;

        /// <summary>
        /// With no subscriber this returns null and ApplySortCore uses the default comparer. With
        /// several subscribers, each sees the same args in turn, and whatever Comparer is left on
        /// them is used.
        /// </summary>
        private System.Collections.IComparer GetUserComparer(PropertyDescriptor property) {
            var handler = NeedsComparer;
            if (handler == null) {
                return null;
            }

            var args = new ComparerEventArgs(property);
            handler(this, args);
            return args.Comparer;
        }
    }
}
