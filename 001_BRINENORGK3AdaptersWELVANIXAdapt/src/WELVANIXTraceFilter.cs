using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using System.Security.Permissions;
using System.Security;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    [SuppressUnmanagedCodeSecurity]
    class WELVANIXTraceFilter : TraceFilter
    {
        readonly TraceFilter _baseFilter;
        /// <summary>
        /// Entries are compared against the first space-delimited word of the message only.
        /// </summary>
        readonly HashSet<string> _filteredMessages = new HashSet<string>
        {
            // lots of unmalnaged code message calls in the main process.  
            // I tried to filter these with the PInvoke attribute but that does not seem to work.
            // So just have to list the most fequent ones here.
                "Connection::ProcessHeartbeat",
                "Connection::RaiseMessageBatchComplete",
                "Host::OnReceiveQueue",
                "Host::OnReceiveQueue(),",
                "Performance::OnCPUThread"
        };

        public WELVANIXTraceFilter(TraceFilter baseFilter)
        {
            _baseFilter = baseFilter;
        }
        public override bool ShouldTrace(TraceEventCache cache, string source, TraceEventType eventType, int id, string formatOrMessage, object[] args, object data1, object[] data)
        {
            // this is important for message performance as we don't need to send/marshal messages we are gonna filter out later
            // remove all messages that were probably sent from unmanaged code
            if(formatOrMessage != null)
            {
                // The key is the text before the first space, so "Host::OnReceiveQueue x" matches
                // "Host::OnReceiveQueue".
                int firstSpace = formatOrMessage.IndexOf(' ');
                // With no space the whole message is the key.
                if(firstSpace == -1) firstSpace = formatOrMessage.Length;
                // Matching is exact and case-sensitive through the default HashSet comparer.
                if(_filteredMessages.Contains(formatOrMessage.Substring(0, firstSpace))) return false;
            }
            // Messages not in the list pass when no base filter is set; otherwise the base filter
            // decides.
            return _baseFilter == null || _baseFilter.ShouldTrace(cache, source, eventType, id, formatOrMessage, args, data1, data);
        }
    }
}
