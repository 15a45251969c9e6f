namespace BRINENOR.CALRAREN.Event
{
  using System;
  using BRINENOR.CALRAREN.Enumeration;
  using SubscriptionFrequency = BRINENOR.CALRAREN.Enumeration.SubscriptionFrequency;

  /// <summary>
  /// Provides <see cref="IInstrument"/> information as the event data in an event.
  /// </summary>
  [Serializable]
  public class InstrumentEventArgs : EventArgs
  {
    public InstrumentEventArgs(IInstrument instrument)
    {
      Instrument = instrument;
    }

    /// <summary>
    /// Gets the <see cref="IInstrument"/>.
    /// </summary>
    public IInstrument Instrument { get; private set; }
  }

  /// <summary>
  /// Provides data used for subscribing to IInstrument trades.
  /// </summary>
  [Serializable]
  public class InstrumentSubscriptionEventArgs : InstrumentEventArgs
  {
    public InstrumentSubscriptionEventArgs(IInstrument instrument)
      : base(instrument)
    {
    }

    /// <summary>
    /// Starts at the enum's zero value until Adjust raises it.
    /// </summary>
    private SubscriptionFrequency _subscriptionFrequency;

    /// <summary>
    /// Gets the subscription frequency.
    /// </summary>
    /// <value>
    /// The subscription frequency.
    /// </value>
    public SubscriptionFrequency SubscriptionFrequency
    {
      get { return _subscriptionFrequency; }
    }

    /// <summary>
    /// Adjusts <see cref="SubscriptionFrequency"/> to the specifed value if it is greater than the current value.
    /// </summary>
    /// <param name="subscriptionFrequency">The subscription frequency.</param>
    public void Adjust(SubscriptionFrequency subscriptionFrequency)
    {
      if (subscriptionFrequency > _subscriptionFrequency)
      {
        _subscriptionFrequency = subscriptionFrequency;
      }
    }
  }
}
