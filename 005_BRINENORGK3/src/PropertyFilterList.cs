/*
 * Holds one property name, a list of filter criteria for it, and a flag for whether null values
 * are included. The one-argument constructor seeds the list with a single null entry, while the
 * two-argument constructor seeds it with the given criterion. Add and Remove work directly on that
 * list.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Security;
using BRINENOR.GK3.Controls.Filtering;

#endregion

namespace BRINENOR.GK3 {
    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    class PropertyFilterList  {
        private readonly string _propertyName;
#pragma warning disable 649
        private readonly List<IFilterCriterion> _items;
#pragma warning restore 649
        private bool _includeNullValues;

        public PropertyFilterList(string propertyName) {
            _propertyName = propertyName;
            _items = new List<IFilterCriterion>();
            // The list therefore starts with one entry, and that entry is null rather than the
            // list being empty.
            Items.Add(null);
        }

        public PropertyFilterList(string propertyname, IFilterCriterion c) {
            _propertyName = propertyname;
            _items = new List<IFilterCriterion>();
            _items.Add(c);
        }

        public string PropertyName {
            get { return _propertyName; }
        }

        public List<IFilterCriterion> Items {
            get { return _items; }
        }

        public bool IncludeNullValues {
            get { return _includeNullValues; }
            set { _includeNullValues = value; }
        }
        
        public void Add(IFilterCriterion c) {
            Items.Add(c);
        }

        public void Remove(IFilterCriterion c) {
            // List.Remove drops only the first equal entry and does nothing if the criterion is
            // absent.
            Items.Remove(c);
        }
    }
}
