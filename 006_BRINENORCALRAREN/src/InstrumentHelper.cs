namespace BRINENOR.CALRAREN
{
  using System;
  using System.Reactive.Linq;
  using BRINENOR.CALRAREN.Enumeration;

  public static class InstrumentHelper
  {
    /// <summary>
    ///  Subscribes and notifies to changes of the instrument's price model.
    ///  The change is signified by firing <see cref="IInstrument.PriceModelChanged"/> which will then be handled by the given call back method.
    ///  The subscription is weak in the sense that it will not prevent <paramref name="target"/> from being garbage collected. If so, the subscription is disposed automatically.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <param name="this"></param>
    /// <param name="target">It is an error if the call back, <paramref name="onNext"/>, refers to this object and hence forming a strong reference.</param>
    /// <param name="onNext">The call back method. It must refer to a static method otherwise this subscription will retain a strong reference to its target. In addtion, it will be called once right after the subscription is made.</param>
    /// <returns>The subscription. Disposing it will unsubscribe, and therefore explicitly break the weak reference.</returns>
    public static IDisposable SubscribePriceModelChanges<T>(this IInstrument @this, T target, Action<T, IInstrument> onNext) where T : class
    {
      // NOTE: This method doesn't belong to IInstrument because the latter is not a subscription producer. We chose not to introduce a new type for grouping contracts for this particular purpose. The user must be cautious not to refer to an IInstrument in the call back.
      if (onNext.Target != null)
      {
        // onNext.Target is read before the null check below, so a null onNext raises
        // NullReferenceException here rather than ArgumentNullException.
        throw new ArgumentException("onNext must refer to a static method otherwise the subscription will retain a strong reference to the target", "onNext");
      }
      if (@this == null)
      {
        throw new NullReferenceException();
      }
      if (onNext == null)
      {
        throw new ArgumentNullException("action");
      }

      // Only a weak reference to target is captured. onNext is static, so the closure keeps
      // neither of them alive.
      var reference = new WeakReference(target);
      IDisposable subscription = null;

      subscription = Observable
        .FromEventPattern(
          x => @this.PriceModelChanged += x,
          x => @this.PriceModelChanged -= x)
        .Subscribe(item =>
        {
          var targetHard = reference.Target as T;
          if (targetHard == null)
          {
            // Once target has been collected, the first event after that disposes the
            // subscription. The variable is assigned before any event can reach this point.
            subscription.Dispose();
            return;
          }
          var sender = (IInstrument)item.Sender;
          onNext(targetHard, sender);
        });
      // Called once right away with the current model. This happens after subscribing, so no
      // change in between is missed.
      onNext(target, @this);
      return subscription;
    }

    /// <summary>
    /// Rounds for the given side: a buy down and a sell up (RoundingOption.Buy and Sell).
    /// </summary>
    public static Price GetPrice(this IInstrument @this, PriceDecimal price, Side side)
    {
      return @this.GetPrice(price, (RoundingOption)side);
    }

    public static Price GetPrice(this IInstrument @this, PriceDecimal price)
    {
      return @this.GetPrice(price, RoundingOption.Nearest);
    }
  }
}
