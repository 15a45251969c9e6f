namespace BRINENOR.CALRAREN.Event
{
  using System;
  using BRINENOR.CALRAREN.Enumeration;

  /// <summary>
  /// Provides <see cref="Order"/> information as the event data in an event.
  /// </summary>
  [Serializable]
  public class OrderEventArgs : EventArgs
  {
    /// <summary>
    /// The order is stored as given, and null is not rejected.
    /// </summary>
    public OrderEventArgs(Order order)
    {
      Order = order;
    }

    /// <summary>
    /// Gets the <see cref="Order"/>.
    /// </summary>
    public Order Order { get; private set; }
  }

  /// <summary>
  /// Provides <see cref="Order"/> information as the event data in an event.
  /// </summary>
  [Serializable]
  public class OrderAddedEventArgs : OrderEventArgs
  {
    /// <summary>
    /// isExternal is fixed at construction and cannot change afterwards.
    /// </summary>
    public OrderAddedEventArgs(Order order, bool isExternal)
      : base(order)
    {
      _isExternal = isExternal;
    }

    private bool _isExternal;

    /// <summary>
    /// Gets a value that incates whether the order came from an external source.
    /// </summary>
    public bool IsExternal
    {
      get { return _isExternal; }
    }
  }
}
