/*
 * Flag bits, one per input, that the cached Part terms test before recomputing.
 */
namespace BRINENOR.OptionsMath.BlackScholes
{
    using System;

    [Flags]
    internal enum VariablesChanged
    {
        Price = 1,
        Strike = 2,
        Rate = 4,
        Time = 8,
        Volatility = 16,
        Yield = 32,
    }

}
