/*
 * Extension methods that turn tuples whose items share one type into arrays in item order, and
 * turn a two-item tuple into a KeyValuePair through MakePair.Do. Each throws
 * NullReferenceException on a null tuple, as an instance call on null would, rather than
 * ArgumentNullException.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace BRINENOR
{
    public static class TupleHelper
    {
        public static T[] ToArray<T>(this Tuple<T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            // A one-item tuple yields a one-element array; for example, Tuple.Create(5) gives { 5
            // }.
            return new[] { @this.Item1 };
        }

        public static T[] ToArray<T>(this Tuple<T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            return new[] { @this.Item1, @this.Item2 };
        }

        public static KeyValuePair<T1, T2> ToPair<T1, T2>(this Tuple<T1, T2> @this)
        {
            if (@this == null) throw new NullReferenceException();
            // Unlike the ToArray overloads, the two item types may differ; Item1 and Item2 are
            // passed to MakePair.Do in that order.
            return MakePair.Do(@this.Item1, @this.Item2);
        }

        public static T[] ToArray<T>(this Tuple<T, T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            return new[] { @this.Item1, @this.Item2, @this.Item3 };
        }

        public static T[] ToArray<T>(this Tuple<T, T, T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            return new[] { @this.Item1, @this.Item2, @this.Item3, @this.Item4 };
        }

        public static T[] ToArray<T>(this Tuple<T, T, T, T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            return new[] { @this.Item1, @this.Item2, @this.Item3, @this.Item4, @this.Item5 };
        }

        public static T[] ToArray<T>(this Tuple<T, T, T, T, T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            return new[] { @this.Item1, @this.Item2, @this.Item3, @this.Item4, @this.Item5, @this.Item6 };
        }

        public static T[] ToArray<T>(this Tuple<T, T, T, T, T, T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            return new[] { @this.Item1, @this.Item2, @this.Item3, @this.Item4, @this.Item5, @this.Item6, @this.Item7 };
        }

        public static T[] ToArray<T>(this Tuple<T, T, T, T, T, T, T, T> @this)
        {
            if (@this == null) throw new NullReferenceException();
            // Rest, typed T in this overload, becomes the eighth element, so the array always has
            // length 8.
            return new[] { @this.Item1, @this.Item2, @this.Item3, @this.Item4, @this.Item5, @this.Item6, @this.Item7, @this.Rest };
        }
    }
}
