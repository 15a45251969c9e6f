/*
 * Holds a native price handle alongside a managed Price value.
 */
using BRINENOR.CALRAREN;

namespace BRINENOR.SpreadBandit
{
	internal struct CachedPrice
	{
		public NativePriceHandle Native;

		public Price Managed;
	}
}
