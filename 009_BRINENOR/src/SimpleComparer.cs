/*
 * Adapts a comparison delegate to both the generic and non-generic IComparer interfaces. The
 * delegate is required at construction.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace BRINENOR
{
    public class SimpleComparer<T>
        : IComparer<T>
        , IComparer
    {
        public delegate int Delegate(T x, T y);

        private readonly Delegate _comparerFunc;

        public SimpleComparer(Delegate comparerFunc)
        {
            if (comparerFunc == null)
                throw new ArgumentNullException("comparerFunc");

            _comparerFunc = comparerFunc;
        }

        public int Compare(T x, T y)
        {
            return _comparerFunc(x, y);
        }

        int IComparer.Compare(object x, object y)
        {
            // A null or wrongly typed argument fails the is check, so an ArgumentException names
            // the bad parameter instead of an InvalidCastException being thrown.
            if (!(x is T))
                throw new ArgumentException("x is not of type " + typeof(T).FullName, "x");

            if (!(y is T))
                throw new ArgumentException("y is not of type " + typeof(T).FullName, "y");

            return Compare((T)x, (T)y);
        }
    }
}
