/*
 * Holds an immutable identifier made of a source string and a fixed array of facets, each facet
 * carrying an identifier string and a display text. The facets are exposed through a read-only
 * IList whose mutating members throw NotSupportedException. Equality checks the source first and
 * then the facets in order, and facets compare by identifier alone, so text never affects equality
 * or hashing. A default instance has a null facet array, which Count, the indexer, ToString,
 * GetDescription and the enumerator each handle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// A multi-faceted identifier which may or may not uniquely describe an instrument.
    /// </summary>
    [DataContract]
    public struct InstrumentIdentifier : IList<InstrumentIdentifier.Facet>, IEquatable<InstrumentIdentifier> {
        /// <summary>
        /// A facet of an instrument identifier.
        /// </summary>
        [Serializable]
        public struct Facet : IEquatable<InstrumentIdentifier.Facet>
        {
            private readonly String _identifier;
            private readonly String _text;

            public String Identifier { get { return _identifier; } }
            public String Text { get { return _text; } }

            /// <summary>
            /// With only an identifier, the same string also serves as the display text.
            /// </summary>
            public Facet(String identifier) {
                if(identifier == null)
                    throw new ArgumentNullException("identifier");

                _identifier = identifier;
                _text = identifier;
            }
            public Facet(String identifier, String text)
            {
                if (identifier == null)
                    throw new ArgumentNullException("identifier");
                if (text == null)
                    throw new ArgumentNullException("text");

                _identifier = identifier;
                _text = text;
            }

            /// <summary>
            /// Hashes the identifier only, matching Equals, which ignores Text; for example, facets
            /// ("A","x") and ("A","y") are equal and hash alike.
            /// </summary>
            public override int GetHashCode() {
                return Identifier.GetHashCode();
            }
            public override bool Equals(object obj)
            {
                return this.AreEqual(obj);
            }
            public bool Equals(Facet other)
            {
                return Object.Equals(Identifier, other.Identifier);
            }
            public static bool operator ==(Facet facetItemA, Facet facetItemB) {
                return facetItemA.Equals(facetItemB);
            }
            public static bool operator !=(Facet facetItemA, Facet facetItemB)
            {
                return !facetItemA.Equals(facetItemB);
            }
        }

        [DataMember]
        private readonly String _source;

        [DataMember]
        private readonly Facet[] _items;

        public String Source { get { return _source; } }

        public InstrumentIdentifier(String source, ICollection<Facet> items) {
            if(source == null)
                throw new ArgumentNullException("source");
            if(items == null)
                throw new ArgumentNullException("items");

            _source = source;
            // The array is sized from Count before enumerating, and the loop stores facets in the
            // collection's enumeration order, which becomes the order that equality compares.
            _items = new Facet[items.Count];
            int i = 0;
            foreach(var item in items) {
                // The constructors reject null identifiers, so a facet with a null identifier can
                // only come from default(Facet), and only such a facet equals it here.
                if(item == default(Facet))
                    throw new ArgumentException("items may not contain default(InstrumentIdentifier)", "items");

                _items[i++] = item;
            }
        }

        public override string ToString() {
            if (_items == null)
                return "(null)";

            // For example, source "X" with identifiers "A" and "B" gives "X:A\B", with a single
            // backslash between identifiers.
            return _source + ":" + String.Join("\\", _items.Select(x => x.Identifier));
        }

        public override int GetHashCode() {
            // Combines the source's hash with one over the facets, whose hashes depend only on
            // their identifiers.
            return HashCodeHelper.CombineHashCodes(
                HashCodeHelper.GetHashCodeShallow(_source),
                HashCodeHelper.GetHashCodeShallowMany(_items)
            );
        }
        public override bool Equals(object obj) {
            return this.AreEqual(obj);
        }
        public bool Equals(InstrumentIdentifier other) {
            if (Source != other.Source)
                return false;

            var a = _items;
            var b = other._items;
            // Two default instances with the same source have null arrays and count as equal.
            if (a == null)
                return b == null;
            if (b == null)
                return false;

            int length = a.Length;
            if (length != b.Length)
                return false;
            for (int i = 0; i < length; i++)
            {
                // Facet inequality compares identifiers only, and position matters: identifiers
                // ["A","B"] and ["B","A"] are not equal.
                if (a[i] != b[i])
                    return false;
            }
            return true;
        }
        public static bool operator ==(InstrumentIdentifier a, InstrumentIdentifier b) {
            return a.Equals(b);
        }
        public static bool operator !=(InstrumentIdentifier a, InstrumentIdentifier b) {
            return !(a == b);
        }

        public String GetDescription(String format) {
            if (_items == null)
                return "(null)";

            // Texts are boxed into an object array so that String.Format takes them as its
            // argument list. For example, the format "{0}/{1}" with texts "x" and "y" yields
            // "x/y", while a placeholder index past the facet count raises FormatException.
            var values = _items.Select(x => (object)x.Text).ToArray();

            return String.Format(format, values);
        }

        public Facet this[int index] { 
            get {
                // A null array is treated as empty, consistent with Count returning 0.
                if (_items == null)
                    throw new ArgumentOutOfRangeException("index");
                else
                    return _items[index];
            }
            set {
                throw new NotSupportedException();
            }
        }

        public int Count {
            get {
                if (_items == null)
                    return 0;
                else
                    return _items.Length;
            }
        }

        public int IndexOf(Facet item) {
            return (_items as IList<Facet>).IndexOf(item);
        }
        void IList<Facet>.Insert(int index, Facet item)
        {
            throw new NotSupportedException();
        }
        void IList<Facet>.RemoveAt(int index)
        {
            throw new NotSupportedException();
        }
        void ICollection<Facet>.Add(Facet item)
        {
            throw new NotSupportedException();
        }
        void ICollection<Facet>.Clear()
        {
            throw new NotSupportedException();
        }
        public bool Contains(Facet item)
        {
            return _items.Contains(item);
        }
        public void CopyTo(Facet[] array, int arrayIndex)
        {
            _items.CopyTo(array, arrayIndex);
        }
        /// <summary>
        /// Reports read-only, consistent with every mutating member throwing.
        /// </summary>
        bool ICollection<Facet>.IsReadOnly
        {
            get { return true; }
        }
        bool ICollection<Facet>.Remove(Facet item)
        {
            throw new NotSupportedException();
        }

        public IEnumerator<Facet> GetEnumerator()
        {
            // A null array enumerates as empty. Skip(0) turns the array into an
            // IEnumerable<Facet>, because Facet[].GetEnumerator() returns only the non-generic
            // IEnumerator.
            return (_items ?? new Facet[0]).Skip(0).GetEnumerator();
        }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
