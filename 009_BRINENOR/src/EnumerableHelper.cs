using System.Collections.Generic;
using System.Linq;

namespace BRINENOR
{
    public static class EnumerableHelper
    {
        /// <summary>
        /// Like Enumerable.ToList, with room for the expected count made first.
        /// </summary>
        public static List<T> ToList<T>(this IEnumerable<T> @this, int capacity)
        {
            var list = new List<T>(capacity);
            list.AddRange(@this);
            return list;
        }

        public static T[] ToArray<T>(this IEnumerable<T> @this, int capacity)
        {
            return @this.ToList(capacity).ToArray();
        }

        /// <summary>
        /// The sequence followed by one more item.
        /// </summary>
        public static IEnumerable<T> ConcatSingle<T>(this IEnumerable<T> @this, T item)
        {
            return @this.Concat(new[] { item });
        }

        /// <summary>
        /// One item followed by the sequence.
        /// </summary>
        public static IEnumerable<T> ConcatSingleBefore<T>(this IEnumerable<T> @this, T item)
        {
            return new[] { item }.Concat(@this);
        }
    }
}
