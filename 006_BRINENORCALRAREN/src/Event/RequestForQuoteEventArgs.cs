namespace BRINENOR.CALRAREN.Event
{
  using System;
  using BRINENOR.CALRAREN.Enumeration;

  /// <summary>
  /// Provides a <see cref="RequestForQuote"/> as the event data in an event.
  /// </summary>
  [Serializable]
  public class RequestForQuoteEventArgs : InstrumentEventArgs
  {
    /// <summary>
    /// Quantity is unsigned, so a negative request size cannot be represented.
    /// </summary>
    public RequestForQuoteEventArgs(IInstrument instrument, DateTime time, Side side, uint quantity)
      : base(instrument)
    {
      Time = time;
      Side = side;
      Quantity = quantity;
    }

    /// <summary>
    /// Gets the time of the request.
    /// </summary>
    public DateTime Time { get; private set; }

    /// <summary>
    /// Gets the side of the request.
    /// </summary>
    public Side Side { get; private set; }

    /// <summary>
    /// Gets the quantity requested.
    /// </summary>
    public uint Quantity { get; private set; }
  }
}
