/*
 * Event data that passes the instrument to InstrumentEventArgs and keeps the depth lists given at
 * construction, readable but not settable from outside.
 */
using System;
using System.Security;

namespace BRINENOR.CALRAREN.Event
{
    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    public class InstrumentDepthUpdatedEventArgs : InstrumentEventArgs
    {
        public DepthLists Depth {get;private set;}

        public InstrumentDepthUpdatedEventArgs(IInstrument instrument, DepthLists depth)
            : base(instrument)
        {
            Depth = depth;
        }
    }
}
