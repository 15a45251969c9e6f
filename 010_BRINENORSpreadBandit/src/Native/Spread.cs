/*
 * Mirrors a native spread as a fixed 760-byte sequential struct, nesting an 8-byte functor type
 * whose static Invoke receives a functor pointer.
 */
using System.Runtime.InteropServices;

namespace BRINENOR.SpreadBandit.Native
{
	[StructLayout( LayoutKind.Sequential, Size = 760 )]
	internal struct Spread
	{
        [StructLayout( LayoutKind.Sequential, Size = 8 )]
        internal struct ReviseSpreadOrdersFunctor
        {
            public static unsafe void Invoke( ReviseSpreadOrdersFunctor* functor )
            {
            }

        }
    }
}
