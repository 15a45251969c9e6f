/*
 * Compares two T objects by the value one PropertyDescriptor reads from each, using whatever
 * IComparer is assigned to Comparer. GetDefaultComparer supplies Comparer<P>.Default for the
 * property type P, and Comparer must be set before Compare is called.
 */
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;

namespace BRINENOR.GK3 {
    public class PropertyComparer<T> : IComparer<T> {
        public IComparer Comparer { get; set; }
        public PropertyDescriptor PropertyDescriptor { get; set; }

        public PropertyComparer(PropertyDescriptor property) {
            PropertyDescriptor = property;
        }

        public IComparer GetDefaultComparer() {
            var genericComparer = typeof(Comparer<>).MakeGenericType(PropertyDescriptor.PropertyType);
            // Reads the public static Default property of the constructed Comparer<P> by
            // reflection; that comparer also implements the non-generic IComparer, so the cast
            // holds.
            return (IComparer)genericComparer.InvokeMember("Default", BindingFlags.GetProperty | BindingFlags.Static | BindingFlags.Public, null, null, null);
        }

        public int Compare(T x, T y) {
            var valx = PropertyDescriptor.GetValue(x);
            var valy = PropertyDescriptor.GetValue(y);
            return Comparer.Compare(valx, valy);
        }
    }
}
