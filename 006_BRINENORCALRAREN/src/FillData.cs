/*
 * Immutable record of one fill of an order whose identity is its Key alone: Equals and GetHashCode
 * use only the key, while sorting goes by time and then by key, so fills sort chronologically even
 * when two share a timestamp.
 */
using System;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    public class FillData : IEquatable<FillData>, IComparable<FillData>
    {
        private readonly Order _order;
        private readonly string _key;
        private readonly DateTime _time;
        private readonly uint _quantity;
        private readonly Price _price;
        private readonly Side _side;

        public Order Order { get { return _order; } }
        public string Key { get { return _key; } }
        public DateTime Time { get { return _time; } }
        public uint Quantity { get { return _quantity; } }
        public Price Price { get { return _price; } }
        public Side Side { get { return _side; } }

        public FillData(Order order, string key, DateTime time, uint quantity, Price price)
        {
            _order = order;
            _key = key;
            _time = time;
            _quantity = quantity;
            _price = price;
            // Side is copied from the order here, so a null order throws NullReferenceException at
            // construction.
            _side = order.Side;
        }

        public bool Equals(FillData other)
        {
            // object.Equals makes two null keys equal, matching the zero hash GetHashCode gives a
            // null key.
            return other != null && object.Equals(Key, other.Key);
        }

        /// <summary>
        /// Compares two FillData by Time, then by Key
        /// </summary>
        public int CompareTo(FillData other)
        {
            // A null other counts as smaller, so nulls sort first.
            if (other == null)
            {
                return 1;
            }
            int result = _time.CompareTo(other._time);
            if (result != 0)
            {
                return result;
            }
            // Ordinal comparison of character codes: with equal times, key A1 sorts before B0
            // because A is 65 and B is 66.
            return string.Compare(_key, other._key, StringComparison.Ordinal);
        }

        public override bool Equals(Object obj)
        {
            FillData other = obj as FillData;
            return other != null && Equals(other);
        }

        public override int GetHashCode()
        {
            return Key == null ? 0 : Key.GetHashCode();
        }
    }
}
