/*
 * Builds a KeyValuePair from two values, with both type arguments inferred by the compiler.
 */
using System.Collections.Generic;

namespace BRINENOR
{
    public static class MakePair
    {
        public static KeyValuePair<T1, T2> Do<T1, T2>(T1 t1, T2 t2)
        {
            return new KeyValuePair<T1, T2>(t1, t2);
        }
    }
}
