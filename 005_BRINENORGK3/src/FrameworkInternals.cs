using System;

namespace BRINENOR.GK3
{
    /// <summary>
    /// Reaches for the framework's internal members that some controls use to go faster. Mono's
    /// WinForms lacks them; there the member is null and the control does the same through the
    /// framework's public members.
    /// </summary>
    internal static class FrameworkInternals
    {
        /// <summary>The exposed member, or null when the framework has no such member.</summary>
        public static T TryExpose<T>(Func<T> expose) where T : class
        {
            try { return expose(); }
            catch (ArgumentException) { return null; }
        }
    }
}
