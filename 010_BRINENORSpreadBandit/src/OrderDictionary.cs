/*
 * Exposes the orders of a native instrument as a read-only dictionary keyed by OrderID,
 * implementing both the generic and non-generic dictionary interfaces. Lookups go through
 * GetOrder, and a null result is treated as an absent key. Keys, Values, Entries, copying and
 * enumeration call GetKeys, GetValues or GetEntries anew on each access. Every mutating member
 * throws NotSupportedException. The only state is the instrument pointer, held in a handle struct,
 * and a private lock object handed out as SyncRoot.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using BRINENOR.CALRAREN;
using BRINENOR.SpreadBandit.Native;
using IInstrument = BRINENOR.SpreadBandit.Native.IInstrument;

namespace BRINENOR.SpreadBandit
{
    /// <summary>
    /// A read-only dictionary of OrderID to Order.
    /// </summary>
    internal sealed partial class OrderDictionary : IDictionary<OrderID, Order>, IDictionary
    {
        #region Fields

        /// <summary>
        /// Holds the native instrument pointer inside a handle struct; the NativeInstrument
        /// property unwraps it again.
        /// </summary>
        private readonly InstrumentHandle _nativeInstrument;
        /// <summary>
        /// Returned by ICollection.SyncRoot so callers can synchronize externally, since
        /// IsSynchronized reports false.
        /// </summary>
        private readonly object _syncRoot;

        #endregion
      
        #region Constructors and Destructors

        /// <summary>
        /// Creates a new instance of the interopCollection that represents the specified ordercollection.
        /// </summary>
        public unsafe OrderDictionary(IInstrument* nativeInstrument)
        {
            // The pointer is stored as given, without a null check.
            var handle = new InstrumentHandle( nativeInstrument );
            _nativeInstrument = handle;
            _syncRoot = new object();
        }

        #endregion

        public bool IsReadOnly { get { return true; } }

        public Order this[OrderID key]
        {
            get
            {
                var value = GetOrder( key );
                // A null from GetOrder means the key is missing, so this indexer throws, unlike
                // the non-generic indexer, which returns null.
                if( value == null )
                {
                    throw new KeyNotFoundException();
                }

                return value;
            }
        }

        Order IDictionary<OrderID, Order>.this[OrderID key]
        {
            get { return this[key]; }
            // Present only to satisfy IDictionary; assigning through it always throws.
            set { throw new NotSupportedException(); }
        }

        object IDictionary.this[object key]
        {
            get
            {
                // A key that is not an OrderID, including null, yields null instead of an
                // exception.
                if( key is OrderID )
                {
                    return GetOrder( (OrderID)key );
                }

                return null;
            }
            set { throw new NotSupportedException(); }
        }

        /// <summary>
        /// GetKeys is called again on every access, so repeated reads do not share one collection.
        /// </summary>
        public ICollection<OrderID> Keys
        {
            get { return GetKeys(); }
        }

        public ICollection<Order> Values
        {
            get { return GetValues(); }
        }

        ICollection IDictionary.Keys
        {
            get { return GetKeys(); }
        }

        ICollection IDictionary.Values
        {
            get { return GetValues(); }
        }

        public ICollection<KeyValuePair<OrderID, Order>> Entries
        {
            get { return GetEntries(); }
        }

        public bool ContainsKey(OrderID key)
        {
            return GetOrder( key ) != null;
        }

        void ICollection.CopyTo(Array array, int index)
        {
            if( array == null )
            {
                throw new ArgumentNullException( "array" );
            }

            if( index < 0 )
            {
                throw new ArgumentOutOfRangeException( "index", "index must be non-negative" );
            }

            var entries = GetEntries();
            int count = entries.Count;
            // The entries must fit from index onward; with Length 10 and count 4, index 6 passes
            // because 10 - 4 = 6 is not below 6, while index 7 throws because 6 < 7.
            if( array.Length - count < index || count < 0 )
            {
                throw new ArgumentException( "Array not large enough", "array" );
            }

            foreach( var entry in entries )
            {
                // Each pair is written as a DictionaryEntry, so the target array's element type
                // must accept that struct or SetValue throws.
                array.SetValue( new DictionaryEntry( entry.Key, entry.Value ), index );
                index++;
            }
        }

        public void CopyTo(KeyValuePair<OrderID, Order>[] array, int index)
        {
            if( array == null )
            {
                throw new ArgumentNullException( "array" );
            }

            if( index < 0 )
            {
                throw new ArgumentOutOfRangeException( "index", "index must be non-negative" );
            }

            var entries = GetEntries();
            int count = entries.Count;
            if( array.Length - count < index || count < 0 )
            {
                throw new ArgumentException( "Array not large enough", "array" );
            }

            // After the same bounds check as the non-generic overload, copying is handed to the
            // entry collection itself.
            entries.CopyTo( array, index );
        }

        public IEnumerator<KeyValuePair<OrderID, Order>> GetEnumerator()
        {
            // Goes through Entries, so each enumeration starts from a newly fetched entry
            // collection.
            return Entries.GetEnumerator();
        }

        public bool TryGetValue(OrderID key, out Order value)
        {
            var order = GetOrder( key );
            value = order;
            return order != null;
        }

        bool ICollection<KeyValuePair<OrderID, Order>>.Contains(KeyValuePair<OrderID, Order> item)
        {
            OrderID key = item.Key;
            // The pair counts as present only when the stored order equals the given value under
            // object.Equals, not merely when the key exists.
            return object.Equals( GetOrder( key ), item.Value );
        }

        bool IDictionary.Contains(object item)
        {
            // A null key is rejected up front, as the IDictionary contract requires.
            if( item == null )
            {
                throw new ArgumentNullException( "item" );
            }

            // don't throw on non-accepted types; just return false
            try
            {
                // Only an OrderID key passes this cast. Anything else yields false.
                return ContainsKey( (OrderID)item );
            }
            catch( InvalidCastException )
            {
                return false;
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        IDictionaryEnumerator IDictionary.GetEnumerator()
        {
            // Wraps the generic enumerator so non-generic callers receive DictionaryEntry values.
            return new DictionaryEnumerator( this.GetEnumerator() );
        }

        bool ICollection.IsSynchronized
        {
            get { return false; }
        }

        object ICollection.SyncRoot
        {
            get { return _syncRoot; }
        }

        bool IDictionary.IsFixedSize
        {
            get { return false; }
        }

        void IDictionary.Add(object key, object value)
        {
            throw new NotSupportedException();
        }

        void IDictionary<OrderID, Order>.Add(OrderID key, Order value)
        {
            throw new NotSupportedException();
        }

        void ICollection<KeyValuePair<OrderID, Order>>.Add(KeyValuePair<OrderID, Order> item)
        {
            throw new NotSupportedException();
        }

        void ICollection<KeyValuePair<OrderID, Order>>.Clear()
        {
            throw new NotSupportedException();
        }

        void IDictionary.Clear()
        {
            throw new NotSupportedException();
        }

        bool IDictionary<OrderID, Order>.Remove(OrderID key)
        {
            throw new NotSupportedException();
        }

        bool ICollection<KeyValuePair<OrderID, Order>>.Remove(KeyValuePair<OrderID, Order> item)
        {
            throw new NotSupportedException();
        }

        void IDictionary.Remove(object key)
        {
            throw new NotSupportedException();
        }

        private unsafe IInstrument* NativeInstrument { get { return _nativeInstrument.Ptr; } }

        /// <summary>
        /// Adapts a KeyValuePair enumerator to IDictionaryEnumerator; Key, Value, Entry and Current
        /// all read the underlying Current, so they are meaningful only after MoveNext has returned
        /// true.
        /// </summary>
        public struct DictionaryEnumerator : IDictionaryEnumerator
        {
            private IEnumerator<KeyValuePair<OrderID, Order>> _underlying;

            public DictionaryEnumerator(IEnumerator<KeyValuePair<OrderID, Order>> underlying)
            {
                _underlying = underlying;
            }

            public KeyValuePair<OrderID, Order> Current
            {
                get { return _underlying.Current; }
            }

            object IEnumerator.Current
            {
                // The non-generic Current yields a boxed DictionaryEntry rather than a
                // KeyValuePair, which is what IDictionaryEnumerator consumers expect.
                get { return Entry; }
            }

            public object Key
            {
                get { return _underlying.Current.Key; }
            }

            public object Value
            {
                get { return _underlying.Current.Value; }
            }

            public DictionaryEntry Entry
            {
                get
                {
                    var current = _underlying.Current;
                    var key = current.Key;
                    return new DictionaryEntry( key, current.Value );
                }
            }

            public bool MoveNext()
            {
                return _underlying.MoveNext();
            }

            public void Reset()
            {
                // Reset is forwarded unchanged, so it succeeds or throws as the wrapped enumerator
                // does.
                _underlying.Reset();
            }
        }
    }
}
