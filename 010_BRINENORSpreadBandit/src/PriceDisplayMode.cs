/*
 * Price formatting choices; FractionalNumeratorOnly is an alias of FractionalNumerator (1).
 */
using System;

namespace BRINENOR.SpreadBandit
{
	public enum PriceDisplayMode
	{
		Decimal,
		FractionalNumerator,
		FractionalNumeratorOnly = FractionalNumerator,
		FractionalFull
	}
}
