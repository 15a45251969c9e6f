/*
 * Runs a quoting strategy on the primary instrument. Formula orders compute price and quantity
 * through the shared GKParser, and are placed, re-priced or cancelled as market updates arrive.
 * Event orders are watched so that a fill on one completes the strategy and cancels the others.
 * Enabling moves Disabled to Enabling, then to Enabled once placed orders report Working; fills,
 * partial fills, rejections and dead statuses push it back through Disable and DoDisable. Most
 * handlers and public mutators route their work through PostOrExecute, and a change parked on an
 * order in a pending status is replayed when that order next reports Working.
 */
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Properties;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;

namespace BRINENOR.GK3.Strategies
{
  [SuppressUnmanagedCodeSecurity]
  [DataContract(IsReference = true)]
  internal partial class FormulaStrategy : StrategyBase
  {
    /// <summary>
    /// One prefixed logger shared by every instance; it is copied into _namelessLogger both in the
    /// constructor and in OnDeserialized, because data-contract deserialization does not run the
    /// constructor.
    /// </summary>
    private static readonly ILog s_logger = new PrefixedLog(Log.ByType(typeof(FormulaStrategy)), "Formula Strategy");

    /// <summary>
    /// Quoting orders, serialized with the strategy. Each gains a LiveOrder once placed and loses
    /// it when unhooked. Adding an order equal to one already held does nothing.
    /// </summary>
    [DataMember]
    private HashSet<FormulaOrder> _formulaOrders;
    /// <summary>
    /// Event orders, serialized with the strategy. A fill on any of their live orders completes the
    /// strategy, and the cancel pass in Complete then pulls the rest.
    /// </summary>
    [DataMember]
    private HashSet<FormulaEventOrder> _eventOrders;

    /// <summary>
    /// Used on reconnect
    /// </summary>
    private StrategyStatus _prevStatus;
    /// <summary>
    /// Snapshot of how many formula orders had a live order when availability dropped, taken
    /// together with _prevStatus just before entering RecoveryMode.
    /// </summary>
    private int _prevLiveOrderCount;

    /// <summary>
    /// Restored from the stream and turned into YearsToExpiry in OnDeserialized; it is carried
    /// across by CopyFromShallow.
    /// </summary>
    [DataMember]
    public DateTime Expiry { get; private set; }

    /// <summary>
    /// A null set is skipped, so this can run on a partly built instance.
    /// </summary>
    public override void InvalidateFormulas()
    {
      // The idea here is to force re-evaluation of all formulas which reference at least one time-based variable
      if (_formulaOrders != null)
      {
        foreach (FormulaOrder order in _formulaOrders)
        {
          order.InvalidateFormulas();
        }
      }
      if (_eventOrders != null)
      {
        foreach (FormulaEventOrder eOrder in _eventOrders)
        {
          eOrder.InvalidateFormulas();
        }
      }
    }

    /// <summary>
    /// Both sets start empty and the theoretical prices start as fresh Price values.
    /// </summary>
    public FormulaStrategy() : base()
    {
      _namelessLogger = s_logger;
      _formulaOrders = new HashSet<FormulaOrder>();
      _eventOrders = new HashSet<FormulaEventOrder>();
      TheoBid = new Price();
      TheoAsk = new Price();
    }

    /// <summary>
    /// The base copy runs first, so CopyFromShallow binds the cloned orders to this instance's
    /// GKParser rather than to the source's.
    /// </summary>
    public FormulaStrategy(FormulaStrategy other) : base(other)
    {
      CopyFromShallow(other);
    }

    /// <summary>
    /// Event orders hold their own instrument, so any that pointed at the old primary, compared by
    /// reference, are moved to the new one. Formula orders read Instruments.Primary when they are
    /// priced.
    /// </summary>
    protected override void Instruments_PrimaryChanged(object sender, InstrumentList.PrimaryChangedEventArgs e)
    {
      this.PostOrExecute(() =>
      {
        foreach (FormulaEventOrder eOrder in _eventOrders)
        {
          if (ReferenceEquals(eOrder.Instrument, e.OldValue))
          {
            eOrder.Instrument = e.NewValue;
          }
        }
      });
    }

    protected override void Instruments_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
    {
      this.PostOrExecute(() =>
      {
        // Add is ignored. Remove throws if an event order still uses a removed instrument. Replace
        // maps by index: with OldItems [A, B] and NewItems [C, D], an event order on B moves to D.
        // Other actions leave orders untouched.
        switch (e.Action)
        {
          case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
            break;
          case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
            foreach (var eOrder in _eventOrders)
            {
              int ind = e.OldItems.IndexOf(eOrder.Instrument);
              if (ind != -1)
              {
                throw new InvalidOperationException("I can't do that");
              }
            }
            break;
          case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
            foreach (var eOrder in _eventOrders)
            {
              int ind = e.OldItems.IndexOf(eOrder.Instrument);
              if (ind != -1)
              {
                eOrder.Instrument = (IInstrument)e.NewItems[ind];
              }
            }
            break;
        }
      });
    }

    /// <summary>
    /// Called after the members are filled in. Status is forced to Disabled, so a restored strategy
    /// needs Enable before it places anything.
    /// </summary>
    [OnDeserialized]
    private void OnDeserialized(StreamingContext context)
    {
      _namelessLogger = s_logger;
      Status = StrategyStatus.Disabled;
      // Every restored order is pointed at this strategy's GKParser, so all formulas share one
      // variable set.
      foreach (FormulaOrder order in _formulaOrders)
      {
        order.GKParser = this.GKParser;
      }
      foreach (FormulaEventOrder order in _eventOrders)
      {
        order.GKParser = this.GKParser; 
      }
      // YearsToExpiry is recomputed before InvalidateFormulas, so the re-evaluation sees the
      // current time to expiry rather than a stale one.
      GKParser.Variables.YearsToExpiry.Value = MathUtil.CalculateYearsToDate(Expiry);
      InvalidateFormulas();
    }

    public override StrategyBase Copy()
    {
      return new FormulaStrategy(this);
    }

    public override void CopyFrom(StrategyBase strategy)
    {
      if (strategy == null)
        throw new ArgumentNullException("strategy");
      // The type check comes before base.CopyFrom, so a wrong type throws before anything is
      // copied.
      FormulaStrategy fStrategy = strategy as FormulaStrategy;
      if (fStrategy == null)
        throw new ArgumentException(string.Format("strategy is not of type {0}", typeof (FormulaStrategy).FullName), "strategy");

      base.CopyFrom(strategy);

      CopyFromShallow(fStrategy);
    }

    /// <summary>
    /// TheoBid and TheoAsk are reset rather than copied. Each order is rebuilt through its copy
    /// constructor against this instance's GKParser, and the current sets are replaced wholesale.
    /// </summary>
    private void CopyFromShallow(FormulaStrategy other)
    {
      TheoBid = new Price();
      TheoAsk = new Price();
      Expiry = other.Expiry;
      _formulaOrders = new HashSet<FormulaOrder>(other._formulaOrders.Select(x => new FormulaOrder(x, GKParser)));
      _eventOrders = new HashSet<FormulaEventOrder>(other._eventOrders.Select(x => new FormulaEventOrder(x, GKParser)));
    }

    /// <summary>
    /// Adds a new order to the order list
    /// </summary>
    /// <param name="order">Order to add</param>
    public void AddOrder(FormulaOrder order)
    {
      // The argument is checked before posting, so the caller gets the exception directly.
      if (order == null)
        throw new ArgumentNullException("order");

      this.PostOrExecute(() => _formulaOrders.Add(order));
    }

    /// <summary>
    /// Adds a new event order to the event order list
    /// </summary>
    /// <param name="order">Event Order to add</param>
    public void AddEventOrder(FormulaEventOrder order)
    {
      if (order == null)
        throw new ArgumentNullException("order");

      this.PostOrExecute(() => _eventOrders.Add(order));
    }

    /// <summary>
    /// Only the sets are cleared. Live orders are not cancelled here, and their handlers stay
    /// attached.
    /// </summary>
    public void DetachOrders()
    {
      this.PostOrExecute(() =>
      {
        _formulaOrders.Clear();
        _eventOrders.Clear();
      });
    }

    public override void Enable()
    {
      // DoEnable only acts when the status is Disabled.
      this.PostOrExecute(DoEnable);
    }

    protected override void DoDisable()
    {
      // Disabling has two phases. While any order is New or Working, the status becomes Disabling
      // and cancels are requested. Each later status event seen while Disabling calls back into
      // this method, which finishes only once WorkingOrders is empty.
      if (WorkingOrders.Any())
      {
        Status = StrategyStatus.Disabling;
        int numCancelling, numFailed;
        if (!CancelAllRegularOrders(out numCancelling, out numFailed))
          _logger.Error("An order cancel request failed");
      }
      else
      {
        // Parked actions are dropped so nothing is replayed on an order after the strategy is
        // disabled.
        foreach (FormulaOrder order in _formulaOrders)
        {
          order.PendingAction = null;
        }
        Status = StrategyStatus.Disabled;
        // You can't disable any event orders we might have
        //  since they haven't been executed yet
        UnhookAllEventOrders();
      }
    }

    /// <summary>
    /// Called for one outcome of this strategy
    /// </summary>
    private void Complete()
    {
      // Complete runs when any event order has filled, so this cancel pass pulls the other
      // event orders still live.
      Status = StrategyStatus.Complete;
      // An order has been filled
      // We need to cancel all other event orders
      int numCancelling, numFailed;
      // Only event orders with a live order are tried; one cancel that fails is logged but does
      // not stop the others.
      if (!CancelAllEventOrders(out numCancelling, out numFailed))
        _logger.Error("An order cancel request failed");
      if (this.Repeat)
        Enable();
    }

    /// <summary>
    /// Lazy query, re-evaluated on each enumeration, so checks such as the count in
    /// order_StatusUpdated see the current statuses. Orders without a live order never appear.
    /// </summary>
    private IEnumerable<FormulaOrder> WorkingOrders
    {
      get
      {
        if (_formulaOrders == null)
          return new FormulaOrder[] { };
        return
          _formulaOrders
            .Select(order => new {order, liveOrder = order.LiveOrder})
            .Where(a => a.liveOrder != null && (a.liveOrder.SimpleStatus == SimpleOrderStatus.New || a.liveOrder.SimpleStatus == SimpleOrderStatus.Working))
            .Select(a => a.order);
      }
    }

    public IEnumerable<FormulaOrder> Bids
    {
      get
      {
        if (_formulaOrders == null)
          return new FormulaOrder[] { };
        // The filter is lazy. From another context it is materialized inside Invoke, so the caller
        // gets a list built on the owning context. On the owning context the caller gets the live
        // query itself.
        IEnumerable<FormulaOrder> qySelected = _formulaOrders.Where(order => order.Side == Side.Buy);
        if (InvokeRequired)
          return (IEnumerable<FormulaOrder>)Invoke(
            new Func<IEnumerable<FormulaOrder>, IEnumerable<FormulaOrder>>(qyAsks1 => qyAsks1.ToList(_formulaOrders.Count)),
            new object[] { qySelected });
        else
          return qySelected;
      }
    }

    public IEnumerable<FormulaOrder> Asks
    {
      get
      {
        if (_formulaOrders == null)
          return new FormulaOrder[] { };
        // Mirrors Bids for sell orders, with the same snapshot behavior off the owning context.
        IEnumerable<FormulaOrder> qySelected = _formulaOrders.Where(order => order.Side == Side.Sell);
        if (InvokeRequired)
          return (IEnumerable<FormulaOrder>)Invoke(
            new Func<IEnumerable<FormulaOrder>, IEnumerable<FormulaOrder>>(qyAsks1 => qyAsks1.ToList(_formulaOrders.Count)),
            new object[] { qySelected });
        else
          return qySelected;
      }
    }

    private IEnumerable<FormulaOrder> LiveOrders
    {
      get
      {
        // Unlike WorkingOrders, this keeps orders whose live order has already ended, as long as
        // LiveOrder is still set.
        if (_formulaOrders == null)
          return new FormulaOrder[] { };
        return
          _formulaOrders.Where(order => order.LiveOrder != null);
      }
    }

    public IEnumerable<FormulaOrder> Orders
    {
      get
      {
        if (_formulaOrders == null)
          return new FormulaOrder[] { };
        // Off the owning context this returns a copied list. On it, the set itself is returned.
        if (InvokeRequired)
          return (IEnumerable<FormulaOrder>)Invoke(new Func<IEnumerable<FormulaOrder>>(() => _formulaOrders.ToList()), new object[0]);
        else
          return _formulaOrders;
      }
    }

    public IEnumerable<FormulaEventOrder> EventOrders
    {
      get
      {
        if (_eventOrders == null)
          return new FormulaEventOrder[] { };
        // Same snapshot rule as Orders; UnhookEventOrder reads through this property rather than
        // the field.
        if (InvokeRequired)
          return (IEnumerable<FormulaEventOrder>)Invoke(new Func<IEnumerable<FormulaEventOrder>>(() => _eventOrders.ToList()), new object[0]);
        else
          return _eventOrders;
      }
    }

    /// <summary>
    /// Places an order
    /// </summary>
    /// <param name="order"></param>
    /// <returns>Whether the operation succeeded or not</returns>
    private bool MakeOrder(Order order)
    {
      // The handlers are attached before NewOrder, so a status event raised while the order is
      // being submitted still reaches this strategy.
      order.StatusUpdated += order_StatusUpdated;
      order.ActionRejected += order_ActionRejected;
      order.IsStaleChanged += order_IsStaleChanged;
      return order.Instrument.NewOrder(order);
    }

    /// <summary>
    /// Clearing LiveOrder removes the order from WorkingOrders and LiveOrders, and lets
    /// UpdateFormulaOrder or DoEnable place a fresh one. An order that no FormulaOrder holds is
    /// only detached.
    /// </summary>
    private void UnhookOrder(Order order)
    {
      order.StatusUpdated -= order_StatusUpdated;
      order.ActionRejected -= order_ActionRejected;
      order.IsStaleChanged -= order_IsStaleChanged;
      FormulaOrder sOrder = _formulaOrders.FirstOrDefault(x => x.LiveOrder == order);
      if (sOrder == null)
        return;
      sOrder.LiveOrder = null;
    }

    private void UnhookEventOrder(Order order)
    {
      order.StatusUpdated -= OnEventOrderStatusUpdated;
      order.ActionRejected -= OnEventOrderActionRejected;
      FormulaEventOrder fOrder = EventOrders.FirstOrDefault(x => x.LiveOrder == order);
      if (fOrder == null)
        return;
      fOrder.LiveOrder = null;
    }

    /// <summary>
    /// Event orders are released without being cancelled; their live orders stay in the market.
    /// </summary>
    private void UnhookAllEventOrders()
    {
      foreach (FormulaEventOrder fOrder in _eventOrders)
      {
        if (fOrder.LiveOrder != null)
        {
          fOrder.LiveOrder.StatusUpdated -= OnEventOrderStatusUpdated;
          fOrder.LiveOrder.ActionRejected -= OnEventOrderActionRejected;
          fOrder.LiveOrder = null;
        }
      }
    }

    private void UnhookAllOrders()
    {
      // LiveOrders is copied to a list first, and each LiveOrder is cleared after its handlers are
      // detached.
      foreach (FormulaOrder sOrder in LiveOrders.ToList())
      {
        sOrder.LiveOrder.StatusUpdated -= order_StatusUpdated;
        sOrder.LiveOrder.ActionRejected -= order_ActionRejected;
        sOrder.LiveOrder.IsStaleChanged -= order_IsStaleChanged;
        sOrder.LiveOrder = null;
      }
    }

    /// <summary>
    /// Replaces an existing order
    /// </summary>
    /// <param name="order">Order object to replace with</param>
    /// <returns>Whether the operation succeeded or not</returns>
    private bool ReplaceOrder(FormulaOrder order, uint qty, Price limitPrice)
    {
      if (order == null)
        throw new ArgumentNullException("order");
      Order liveOrder = order.LiveOrder;
      // Relies on SimpleOrderStatus ordering New and Working below every other status: anything
      // above Working is treated as finished.
      if (liveOrder == null || liveOrder.SimpleStatus > SimpleOrderStatus.Working)
      {
        // No point to order change a dead order
        return false;
      }

      // While a previous request is still pending, the change is parked and reported as success.
      // order_StatusUpdated replays it through ExecutePending on the next Working or Replaced
      // status. A newer change overwrites an older parked one.
      if (OrderStatusHelper.IsPending(liveOrder.Status))
      {
        order.PendingAction = new PendingAction(OrderAction.Change, limitPrice, qty, DateTime.Now);
        return true;
      }

      //change the order
      if (liveOrder.Replace(qty, limitPrice))
      {
        _logger.InfoFormat("Changed order {0}: {1} @ {2}", liveOrder.OrderID, qty, limitPrice);
        return true;
      }

      _logger.ErrorFormat("Change request failed for order {0}", liveOrder.OrderID);
      return false;
    }

    /// <summary>
    /// Cancels an existing order
    /// </summary>
    /// <param name="order">Order object to cancel</param>
    /// <returns>Whether the operation succeeded or not</returns>
    private bool CancelOrder(FormulaOrder order)
    {
      if (order == null)
        throw new ArgumentNullException("order");

      Order liveOrder = order.LiveOrder;
      // No live order means nothing to cancel, which counts as success rather than failure.
      if (liveOrder == null)
      {
        // No point to cancel a dead order
        return true;
      }

      if (OrderStatusHelper.IsPending(liveOrder.Status))
      {
        order.PendingAction = new PendingAction(OrderAction.Cancel, default(Price), 0, DateTime.Now);
        return true;
      }
      // A live order that is neither pending nor working has already ended, so its parked action
      // is dropped and success is returned.
      if (!OrderStatusHelper.IsWorking(liveOrder.Status))
      {
        order.PendingAction = null;
        return true;
      }

      if (liveOrder.Instrument.CancelOrder(liveOrder))
      {
        _logger.InfoFormat("Canceled order {0}", liveOrder.OrderID);
        return true;
      }

      _logger.ErrorFormat("Cancel request failed for order {0}", liveOrder.OrderID);
      return false;
    }

    private bool CancelEventOrder(FormulaEventOrder order)
    {
      if (order == null)
        throw new ArgumentNullException("order");

      Order liveOrder = order.LiveOrder;
      // Unlike CancelOrder, a missing live order counts as failure. CancelAllEventOrders skips
      // those orders beforehand, so they never reach this check there.
      if (liveOrder == null)
      {
        return false;
      }
      if (OrderStatusHelper.IsPending(liveOrder.Status))
      {
        order.PendingAction = new PendingAction(OrderAction.Cancel, default(Price), 0, DateTime.Now);
        return true;
      }

      if (liveOrder.Instrument.CancelOrder(order.LiveOrder))
      {
        _logger.InfoFormat("Canceled event order {0}", liveOrder.OrderID);
        return true;
      }

      _logger.ErrorFormat("Cancel request failed for event order {0}", liveOrder.OrderID);
      return false;
    }

    /// <summary>
    /// Cancels all the regular and event orders.
    /// </summary>
    /// <param name="numRegularCancelling">Number of regular orders canceled, is zero if none.</param>
    /// <param name="numEventCancelling">Number of event orders canceled, is zero if none.</param>
    /// <param name="numFailedRegular">Number of regular cancel requests failed</param>
    /// <param name="numFailedEvent">Number of event cancel requests failed</param>
    /// <returns>Whether all canceling requests succeeded.</returns>
    private bool CancelAllOrders(out int numRegularCancelling, out int numEventCancelling, out int numFailedRegular, out int numFailedEvent)
    {
      // The non-short-circuit & runs both cancel passes even when the first fails. With &&, the
      // event out parameters could be left unassigned, which C# rejects.
      return CancelAllRegularOrders(out numRegularCancelling, out numFailedRegular)
        & CancelAllEventOrders(out numEventCancelling, out numFailedEvent);
    }

    private bool CancelAllRegularOrders(out int numCancelling, out int numFailed)
    {
      numCancelling = 0;
      numFailed = 0;
      // Example: three working orders where one cancel request fails gives numCancelling 2 and
      // numFailed 1, and the method returns false.
      foreach (FormulaOrder order in WorkingOrders)
      {
        // Try and cancel the order
        if (CancelOrder(order))
          // Cancel request succeeded
          numCancelling++;
        else
          // Cancel request failed
          numFailed++;
      }
      return numFailed == 0;
    }

    private bool CancelAllEventOrders(out int numCancelling, out int numFailed)
    {
      numCancelling = 0;
      numFailed = 0;
      foreach (FormulaEventOrder order in EventOrders)
      {
        // Do we have one? If not forget about it
        if(order.LiveOrder == null)
          continue;

        // Try and cancel the order
        if (CancelEventOrder(order))
          // Cancel request succeeded
          numCancelling++;
        else
          // Cancel request failed
          numFailed++;
      }
      return numFailed == 0;
    }
    #region Market update

    protected override void Instruments_InstrumentUpdated(object sender, InstrumentEventArgs e)
    {
      this.PostOrExecute(() =>
      {
        // UI theoretical values refresh on every update. Orders are re-priced only in Enabled, not
        // while Enabling, Disabling or RecoveryMode.
        UpdateUIOrders();
        if (Status != StrategyStatus.Enabled)
          return;
        foreach (FormulaOrder sOrder in _formulaOrders)
        {
          UpdateFormulaOrder(sOrder);
        } 
      });
    }

    protected override void OnAvailabilityChanged(bool? availiability)
    {
      // Only a true value counts as available; false and null are both handled as lost
      // availability.
      if (availiability == true)
        return;
      
      if (Status != StrategyStatus.Disabled)
      {
        this.PostOrExecute(() =>
        {
          // The status is checked before posting but saved inside the posted work. In
          // RecoveryMode, UpdateFormulaOrder and order_StatusUpdated ignore their work until
          // order_IsStaleChanged decides the outcome.
          _prevStatus = Status;
          _prevLiveOrderCount = LiveOrders.Count();
          Status = StrategyStatus.RecoveryMode;
          return;
        });
      }
    }

    /// <summary>
    /// Sets Disabled straight away without waiting for cancel confirmations. Regular live orders
    /// stay hooked, so their Canceled statuses still arrive; event orders are unhooked.
    /// </summary>
    private void ForceDisable()
    {
      this.PostOrExecute(() =>
      {
        int numRegularCancelling, numEventCanceling, numFailedRegular, numFailedEvent;
        if (!CancelAllOrders(out numRegularCancelling, out numEventCanceling, out numFailedRegular, out numFailedEvent))
        {
          _logger.Error("An order cancel request failed");
        }
        UnhookAllEventOrders();
        Status = StrategyStatus.Disabled;
      });
    }
    #endregion

    public override void ForceVariableUpdates()
    {
      this.PostOrExecute(() =>
      {
        if (GKParser.Variables != null)
          GKParser.Variables.ForceUpdate();
      });
    }

    public override void UpdateUIOrders()
    {
      this.PostOrExecute(() =>
      {
        if (GKParser.Variables == null)
          return;
        // Only the first bid and first ask drive the UI, and a HashSet does not define which
        // element comes first.
        FormulaOrder bid = Bids.FirstOrDefault();
        double dSelectTheo, dVol;
        if (bid != null)
        {
          dVol = bid.Volatility;
          // The shared Volatility variable is set to this order's value before its price function
          // runs. After both blocks it holds the ask's volatility whenever an ask exists.
          GKParser.Variables.Volatility.Value = dVol;
          BidVol = dVol;
          if (bid.Enabled)
          {
            if (bid.PriceFunction != null)
            {
              dSelectTheo = bid.PriceFunction();
              // The theoretical bid is rounded up and the theoretical ask is rounded down.
              TheoBid = Instruments.Primary.GetPrice(PriceDecimal.Custom(dSelectTheo), RoundingOption.Up);
            }
            if (bid.QuantityFunction != null)
            {
              TheoBidQuantity = bid.QuantityValue();
            }
          }
        }

        FormulaOrder ask = Asks.FirstOrDefault();
        if (ask != null)
        {
          dVol = ask.Volatility;
          GKParser.Variables.Volatility.Value = dVol;
          AskVol = dVol;
          if (ask.Enabled)
          {
            if (ask.PriceFunction != null)
            {
              dSelectTheo = ask.PriceFunction();
              TheoAsk = Instruments.Primary.GetPrice(PriceDecimal.Custom(dSelectTheo), RoundingOption.Down);
            }
            if (ask.QuantityFunction != null)
            {
              TheoAskQuantity = ask.QuantityValue();
            }
          }
        }
      });
    }

    private bool UpdateFormulaOrder(FormulaOrder order)
    {
      // Skipped orders report true. False means either the strategy was disabled or the live order
      // already matches.
      if (Status == StrategyStatus.RecoveryMode || !order.Enabled)
        return true;

      order.CalculatePrice();
      order.CalculateQuantity();
        
      // Rounding depends on side, so the same unrounded value can give different bid and ask
      // prices.
      Price price = Instruments.Primary.GetPrice(order.UnroundedPrice, order.Side);
      // One invalid price or zero quantity disables the whole strategy, not just this order.
      if (!price.IsValid || order.Quantity == 0)
      {
        Disable("Failed to update formula order: A price or quantity was invalid");
        return false;
      }
      Price livePrice = default(Price);
      uint liveQty = 0;
      if (order.LiveOrder != null)
      {
        livePrice = order.LiveOrder.LimitPrice;
        liveQty = order.LiveOrder.WorkingQuantity;
        // An unchanged price and working quantity sends nothing.
        if (price == livePrice && order.Quantity == liveQty)
          return false;
      }

      // A buy crosses at or above the merged ask, and a sell at or below the merged bid. Example:
      // with the ask at 10.05, a buy priced 10.05 crosses. An invalid opposite side never counts
      // as crossing.
      bool crossingMarket = false;
      switch(order.Side)
      {
        case Side.Buy://Bid
          Price ask = Instruments.Primary.MergedAsk;
          crossingMarket = ask.IsValid && price >= ask;
          break;
        case Side.Sell://Ask
          Price bid = Instruments.Primary.MergedBid;
          crossingMarket = bid.IsValid && price <= bid;
          break;
      }

      // A hidden order is sent only when it crosses and has no live order. Once live, it is not
      // re-priced here.
      if(!order.Show)
      {
        if (crossingMarket && order.LiveOrder == null)
        {
          Order o = new Order(
            Instruments.Primary,
            order.Account,
            order.Side,
            order.Type,
            order.Quantity,
            OrderSource.Gatekeeper,
            Name,
            price);
          o.Color = System.Drawing.Color.Yellow;
          MakeOrder(o);
          order.LiveOrder = o;
        }
        return true;
      }
        
      // DoNotCross is enforced here only for shown orders; hidden ones returned above.
      if (crossingMarket)
      {
        if (order.DoNotCross)
        {
          Disable("Crossing market");
          return false;
        }
      }

      // The result is ignored. A shown order with no live order is not placed here, because
      // ReplaceOrder returns false for it.
      ReplaceOrder(order, order.Quantity, price);
      return true;
    }

    private void DoEnable()
    {
      // Only Disabled leads anywhere; in every other status the call does nothing.
      switch (Status)
      {
        case StrategyStatus.Disabled:
          Status = StrategyStatus.Enabling;

          Dictionary<FormulaOrder, Tuple<uint, Price>> orders =
            new Dictionary<FormulaOrder, Tuple<uint, Price>>();

          // First pass: every enabled order is priced and validated before anything is sent, so an
          // invalid price or quantity stops the enable with no order placed.
          foreach (FormulaOrder order in _formulaOrders.Where(order => order.Enabled))
          {
            // Ensure updated variables!
            GKParser.Variables.Volatility.Value = order.Volatility;
            // Price and quantity are calculated after Volatility is set to this order's value,
            // because the formulas read it from the shared variables.
            order.CalculatePrice();
            order.CalculateQuantity();

            uint qty = order.Quantity;
            Price price = Instruments.Primary.GetPrice(order.UnroundedPrice, order.Side);

            if (order.DoNotCross || !order.Show)
            {
              bool crossMarket = false;
              switch (order.Side)
              {
                case Side.Buy: // Bid
                  Price ask = Instruments.Primary.MergedAsk;
                  // Price validity is tested here because the invalid-price check comes only after
                  // this block.
                  crossMarket = price.IsValid && ask.IsValid && price >= ask;
                  break;
                case Side.Sell: // Ask
                  Price bid = Instruments.Primary.MergedBid;
                  crossMarket = price.IsValid && bid.IsValid && price <= bid;
                  break;
              }

              if (order.DoNotCross && crossMarket)
              {
                Disable("Crossing market");
                return;
              }

              // A hidden order is queued only if it crosses and has no live order. Otherwise it is
              // skipped, and it also skips the invalid-price check below.
              if (!order.Show)
              {
                if (crossMarket && order.LiveOrder == null)
                  orders.Add(order, Tuple.Create(qty, price));
                continue;
              }
            }
            
            // Failure conditions - if there's an issue, halt
            if (!price.IsValid || qty == 0)
            {
              Disable("A price or quantity was invalid");
              return;
            }
            orders.Add(order, Tuple.Create(qty, price));
          }

          // With nothing to place, no Working status will arrive to promote the strategy, so it
          // becomes Enabled at once.
          if (orders.Count == 0)
          {
            Status = StrategyStatus.Enabled;
            return;
          }

          foreach (var pair in orders)
          {
            FormulaOrder order = pair.Key;
            uint qty = pair.Value.Item1;
            Price price = pair.Value.Item2;

            if (!order.Enabled)
              continue;
            // Place the order
            Order mOrder =
              new Order(
                Instruments.Primary,
                order.Account,
                order.Side,
                order.Type,
                qty,
                OrderSource.Gatekeeper,
                Name,
                price);
            mOrder.Color = System.Drawing.Color.Yellow;
            // If a placement fails midway, orders placed earlier in this loop keep their
            // LiveOrder.
            if (!MakeOrder(mOrder))
            {
              Disable("Could not place order {0}", mOrder);
              return;
            }
            _logger.InfoFormat("Order {0} placed", mOrder.OrderID);
            // LiveOrder is set only after a successful placement, so a failed order is never
            // tracked.
            order.LiveOrder = mOrder;
          }
          break;
      }
    }

    private void ExecutePending(FormulaOrder order)
    {
      // Callers pass only orders that have a parked action; any other call throws.
      PendingAction action = order.PendingAction;
      if (action == null)
        throw new InvalidOperationException("You can't call me >:{");
      Order liveOrder = order.LiveOrder;
      switch (action.Action)
      {
        case OrderAction.Change:
          // If the live order already sits at the parked price and working quantity, the action is
          // dropped without a request.
          if (liveOrder.LimitPrice == action.Price && liveOrder.WorkingQuantity == action.Quantity)
          {
            order.PendingAction = null;
            return;
          }
          // The target working quantity is turned into a total order quantity. Example: base 10
          // with working 6 (4 filled) and a target of 8 gives 10 + 8 - 6 = 12.
          liveOrder.Replace(liveOrder.BaseQuantity + action.Quantity - liveOrder.WorkingQuantity, action.Price);
          break;
        case OrderAction.Cancel:
          liveOrder.Cancel();
          break;
      }
      order.PendingAction = null;
    }

    private void ExecutePendingEventOrder(FormulaEventOrder order)
    {
      // A live order changed after the action was parked makes the action out of date, so it is
      // dropped unapplied.
      if (order.PendingAction.ActionRequestTime < order.LiveOrder.ChangeTime)
      {
        order.PendingAction = null;
        return;
      }
      switch (order.PendingAction.Action)
      {
        case OrderAction.Change:
          Order eOrder = order.LiveOrder;
          eOrder.Replace(order.PendingAction.Quantity, order.PendingAction.Price);
          break;
        case OrderAction.Cancel:
          order.LiveOrder.Cancel();
          break;
      }
      order.PendingAction = null;
    }

    private void order_ActionRejected(object sender, OrderActionRejectedEventArgs e)
    {
      // Any rejected action on a regular order disables the whole strategy.
      Disable("Order {0} rejected: {1}", e.OrderAction, e.Message);
    }

    void order_StatusUpdated(object sender, OrderEventArgs e)
    {
      // The status is taken as reported: by the time the strategy thread runs, an order that was
      // acknowledged may be filled already, and its fill must not be handled twice.
      OrderStatus orderStatus = e.Order.Status;
      this.PostOrExecute(() =>
      {
        // In RecoveryMode, regular status events are ignored; order_IsStaleChanged decides what
        // happens.
        if (Status == StrategyStatus.RecoveryMode)
          return;
        Order eOrder = e.Order;
        _logger.InfoFormat(Resources.Status_changed_to_0_for_order_1, orderStatus, eOrder);
        switch (orderStatus)
        {
          case OrderStatus.Working:
          case OrderStatus.Replaced:
            // While Disabling, each acknowledgement re-runs DoDisable so it can finish once
            // nothing is working.
            if (Status == StrategyStatus.Disabling)
            {
              DoDisable();
              return;
            }
            FormulaOrder t =
              WorkingOrders.FirstOrDefault(x => x.PendingAction != null && x.LiveOrder == eOrder);
            if (t != null)
              ExecutePending(t);
            // Example: with two enabled shown orders, the first Working leaves the status at
            // Enabling (1 ≠ 2), and the second makes it Enabled.
            if (Status == StrategyStatus.Enabling && WorkingOrders.Count() == _formulaOrders.Count(x => x.Enabled && x.Show))
              Status = StrategyStatus.Enabled;
            break;
          case OrderStatus.Filled:
            // The fill quantity and the order's limit price are written into the shared Fill
            // variables before FireEventOrders runs.
            GKParser.Variables.Fill.Qty.Value = eOrder.FillQuantity;
            GKParser.Variables.Fill.Price.Value = (double)eOrder.LimitPrice.Decimal;
            FireEventOrders(eOrder);
            Disable("Order filled");
            break;
          case OrderStatus.PartialFilled:
            if (Status == StrategyStatus.Disabling)
            {
              DoDisable();
              return;
            }
            // The order is unhooked before Cancel, so the Canceled status that follows does not
            // reach this handler again.
            UnhookOrder(e.Order);
            e.Order.Cancel();
            Disable("Order partial filled");
            break;
          case OrderStatus.Canceled:
          case OrderStatus.Rejected:
          case OrderStatus.Expired:
          case OrderStatus.Deleted:
            // Once the order is dead it is unhooked. Outside Disabling the strategy disables;
            // during Disabling, DoDisable checks whether any order is still working.
            UnhookOrder(e.Order);
            if (Status != StrategyStatus.Disabling)
            {
              Disable("Order status became {0}", orderStatus);
              return;
            }
            DoDisable();
            break;
        }
      });
    }

    private void order_IsStaleChanged(object sender, EventArgs e)
    {
      this.PostOrExecute(() =>
      {
        // Acts only in RecoveryMode, and only once every regular and event live order that exists
        // reports not stale. A reconnect then ends in Disable rather than a resumed strategy.
        if (Status != StrategyStatus.RecoveryMode || !_formulaOrders.Select(x => x.LiveOrder).Concat(_eventOrders.Select(x => x.LiveOrder)).Where(x => x != null).All(x => !x.IsStale))
          return;
        Disable("Instrument disconnected and reconnected");
      });
    }

    /// <summary>
    /// Reacts to a status being updated with an event order
    /// </summary>
    /// <param name="sender">Event source</param>
    /// <param name="e">Event arguments</param>
    private void OnEventOrderStatusUpdated(object sender, OrderEventArgs e)
    {
      this.PostOrExecute(() =>
      {
        // Working replays a parked action and Filled completes the strategy. Every other status,
        // including Replaced and Canceled, goes to DoDisable.
        switch (e.Order.Status)
        {
          case OrderStatus.Working:
            FormulaEventOrder eorder = EventOrders.FirstOrDefault(x => x.PendingAction != null && x.LiveOrder == e.Order);
            if (eorder != null)
              ExecutePendingEventOrder(eorder);
            break;
          case OrderStatus.Filled:
            UnhookEventOrder(e.Order);
            // Complete the overall strategy as one of the possible outcomes has been filled
            Complete();
            break;
          default:
            // Fail case - anything but a working order is bad
            DoDisable();
            break;
        }
      });
    }

    private void OnEventOrderActionRejected(object sender, OrderActionRejectedEventArgs e)
    {
      this.PostOrExecute(() =>
      {
        // Any rejected event order action disables the strategy.
        Disable(string.Format("Event order {0} rejected: {1}", e.OrderAction, e.Message));
      });
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        // Unhooking comes before clearing, because both unhook passes find the live orders through
        // the sets.
        UnhookAllEventOrders();
        UnhookAllOrders();
        _formulaOrders.Clear();
        _eventOrders.Clear();
      }
      // ReSharper disable RedundantBaseQualifier
      base.Dispose(disposing);
      // ReSharper restore RedundantBaseQualifier
    }

    public void ForceUpdate()
    {
      this.PostOrExecute(() =>
      {
        // Only orders with a live order are re-evaluated, and Status is not checked here, unlike
        // Instruments_InstrumentUpdated.
        foreach (FormulaOrder order in LiveOrders)
        {
          UpdateFormulaOrder(order);
        }
      });
    }
  }
}
