using System;
using System.Linq;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Strategies
{
  internal partial class FormulaStrategy
  {
    /// <summary>
    /// On a fill, places each enabled event order: its price and quantity come from its formulas
    /// (which can read the fill's values), its side is the filled order's side or the other one,
    /// and it goes on its own instrument, or on the primary when it has none. An event order that
    /// is still live, or whose price or quantity is not valid, is not placed.
    /// </summary>
    private void FireEventOrders(Order filledOrder)
    {
      foreach (FormulaEventOrder eventOrder in _eventOrders.Where(x => x.Enabled && x.LiveOrder == null))
      {
        IInstrument instrument = eventOrder.Instrument ?? Instruments.Primary;
        Side side = eventOrder.SameSide ? filledOrder.Side : (filledOrder.Side == Side.Buy ? Side.Sell : Side.Buy);
        double quantity = eventOrder.QuantityFunction != null ? eventOrder.QuantityFunction() : 0;
        if (eventOrder.MaxQuantity > 0 && quantity > eventOrder.MaxQuantity)
          quantity = eventOrder.MaxQuantity;
        Price price = eventOrder.PriceFunction != null
          ? instrument.GetPrice(PriceDecimal.Custom(eventOrder.PriceFunction()), side)
          : default(Price);
        if (!price.IsValid || double.IsNaN(quantity) || quantity < 1)
        {
          _logger.ErrorFormat("Event order on {0} not placed: price {1}, quantity {2}", instrument.ShortDescription, price, quantity);
          continue;
        }
        var order = new Order(instrument, eventOrder.Account, side, eventOrder.OrderType, (uint)quantity, OrderSource.Gatekeeper, Name,
          price, default(Price), default(DateTime), eventOrder.TimeInForce, 0);
        order.Color = System.Drawing.Color.Yellow;
        order.StatusUpdated += OnEventOrderStatusUpdated;
        order.ActionRejected += OnEventOrderActionRejected;
        eventOrder.LiveOrder = order;
        if (instrument.NewOrder(order))
        {
          _logger.InfoFormat("Event order {0} placed", order.OrderID);
          continue;
        }
        UnhookEventOrder(order);
        _logger.ErrorFormat("Could not place event order {0}", order);
      }
    }
  }
}
