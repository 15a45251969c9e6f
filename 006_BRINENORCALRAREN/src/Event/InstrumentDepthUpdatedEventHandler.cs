using System;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN.Event
{
    /// <summary>
    /// Event args when instrument depth updated.
    /// </summary>
    /// <param name="sender">The object that raised the event.</param>
    /// <param name="e">Additional event arguments.</param>
    public delegate void InstrumentDepthUpdatedEventHandler(Object sender, InstrumentDepthUpdatedEventArgs e);
}
