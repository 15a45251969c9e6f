/*
 * Combinable flag bits, one distinct power of two per pricing input.
 */
namespace BRINENOR.OptionsMath.Black76
{
    using System;

    [Flags]
    internal enum VariablesChanged
    {
        Future = 1,
        Strike = 2,
        Rate = 4,
        Time = 8,
        Volatility = 16,
    }
}
