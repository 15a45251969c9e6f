namespace BRINENOR
{
    /// <summary>
    ///     Denotes "nothing"
    /// </summary>
    public sealed class IgnoredC { }

    /// <summary>
    ///     Denotes "nothing"
    /// </summary>
    public struct IgnoredS { }

    /// <summary>
    ///     Denotes "nothing"
    /// </summary>
    public static class Ignored
    {
        /// <summary>
        /// Both members stand for "no value": S is the default of a struct, C is always null.
        /// </summary>
        public static IgnoredS S { get { return default(IgnoredS); } }
        public static IgnoredC C { get { return null; } }
    }
}
