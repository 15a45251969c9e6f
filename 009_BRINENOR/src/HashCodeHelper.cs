using System.Collections;

namespace BRINENOR
{
    public static class HashCodeHelper
    {
        /// <summary>
        /// Mixes hash codes in order, so (a, b) and (b, a) differ.
        /// </summary>
        public static int CombineHashCodes(params int[] hashCodes)
        {
            unchecked
            {
                int hash = 17;
                foreach (int hashCode in hashCodes)
                    hash = hash * 31 + hashCode;
                return hash;
            }
        }

        /// <summary>
        /// The one-value form of GetHashCodeShallow, callable on the value.
        /// </summary>
        public static int GetHashCodeShallow(this object value)
        {
            return GetHashCodeShallowMany(new[] { value });
        }

        /// <summary>
        /// Combines the values' own hash codes without looking into them; null counts as 0.
        /// </summary>
        public static int GetHashCodeShallow(params object[] values)
        {
            return GetHashCodeShallowMany(values);
        }

        /// <summary>
        /// Combines the hash codes of the items of a sequence; a null sequence counts as 0.
        /// </summary>
        public static int GetHashCodeShallowMany(IEnumerable values)
        {
            if (values == null) return 0;
            unchecked
            {
                int hash = 17;
                foreach (object value in values)
                    hash = hash * 31 + (value == null ? 0 : value.GetHashCode());
                return hash;
            }
        }
    }
}
