using System;
using System.Collections.Specialized;
using System.Linq;

namespace JALVANEX
{
    /// <summary>
    /// Query parameters that print as a URL-encoded query string (k=v&amp;k2=v2).
    /// </summary>
    internal class HttpValueCollection : NameValueCollection
    {
        public override string ToString()
        {
            return string.Join("&", AllKeys.SelectMany(key => (GetValues(key) ?? new string[] { null }).Select(value =>
                Uri.EscapeDataString(key ?? "") + "=" + Uri.EscapeDataString(value ?? ""))));
        }
    }
}
