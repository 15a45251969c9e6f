using System.Collections.Generic;

namespace BRINENOR
{
    /// <summary>
    /// The framework's messages for the errors that the collection helpers raise.
    /// </summary>
    internal static class SystemSR
    {
        private static readonly Dictionary<string, string> Messages = new Dictionary<string, string>
        {
            { "InvalidOperation_EnumOpCantHappen", "Enumeration has either not started or has already finished." },
            { "InvalidOperation_EnumFailedVersion", "Collection was modified; enumeration operation may not execute." },
            { "Serialization_InvalidOnDeser", "OnDeserialization method was called while the object was not being deserialized." },
        };

        public static string GetString(string key)
        {
            string message;
            return Messages.TryGetValue(key, out message) ? message : key;
        }
    }
}
