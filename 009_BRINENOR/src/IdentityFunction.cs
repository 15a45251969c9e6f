/*
 * Instance yields a function that returns its argument unchanged.
 */
using System;

namespace BRINENOR
{
    public static class IdentityFunction<TElement>
    {
        public static Func<TElement, TElement> Instance
        {
            get { return (TElement x) => x; }
        }
    }
}
