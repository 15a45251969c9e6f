using System;
using System.Collections.Generic;
using System.Linq;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using BRINENOR.SpreadBandit.@internal;

namespace BRINENOR.SpreadBandit
{
	/// <summary>
	/// The engine: the spread's prices and book from the legs' books, quotes on the active-quoting
	/// legs for each order on the spread, hedges of quote fills on the other legs, and the spread
	/// order's fills once every leg has filled its part, never beyond its quantity.
	/// </summary>
	public sealed unsafe partial class SpreadInstrument
	{
		/// <summary>
		/// The state of one order on the spread, per leg where it has an array.
		/// </summary>
		private sealed class SpreadOrder
		{
			public Order Order;
			/// <summary>Spread lots to execute in all, and their price.</summary>
			public uint Quantity;
			public double Limit;
			/// <summary>Spread lots executed by quote fills, at most Quantity.</summary>
			public double Executed;
			/// <summary>Lots of the leg filled by its quotes or sent as hedges, less those sent back.</summary>
			public uint[] Committed;
			public uint[] Filled;
			public double[] FilledValue;
			/// <summary>Spread lots reported filled on the order.</summary>
			public uint Done;
			public Order[] Quotes;
			public bool Cancelling;
			public bool Deleted;

			public SpreadOrder(Order order, int legs)
			{
				Order = order;
				Quantity = order.BaseQuantity;
				Limit = order.LimitPrice.Decimal.Value;
				Committed = new uint[legs];
				Filled = new uint[legs];
				FilledValue = new double[legs];
				Quotes = new Order[legs];
			}
		}

		/// <summary>
		/// A quote or hedge that the engine works on a leg.
		/// </summary>
		private sealed class LegOrder
		{
			public SpreadOrder Parent;
			public int Leg;
			public bool IsQuote;
			public uint Filled;
			public bool Cancelling;
			public bool Deleted;
		}

		private Dictionary<Order, SpreadOrder> _spreadOrders;
		private Dictionary<Order, LegOrder> _legOrders;
		private List<Action> _outbox;
		private DiscoveryState _discoveryState;

		/// <summary>
		/// The engine's calls to the legs and to the spread's orders wait here while it holds its
		/// lock, and run once the lock is let go: an adapter that answers on its own thread cannot
		/// then wait on a thread that waits on the lock.
		/// </summary>
		private void Post(Action action)
		{
			_outbox.Add( action );
		}

		private void Flush()
		{
			for( ; ; ) {
				Action[] actions;
				lock( _mutex ) {
					if( _outbox.Count == 0 )
						return;
					actions = _outbox.ToArray();
					_outbox.Clear();
				}
				foreach( var action in actions )
					action();
			}
		}

		private int Lot(int leg)
		{
			return Math.Abs( _legs[leg].OrderMultiplier );
		}

		/// <summary>
		/// The side of a leg when the spread goes to spreadSide: a negative order multiplier turns it.
		/// </summary>
		private Side LegSide(int leg, Side spreadSide)
		{
			return _legs[leg].OrderMultiplier > 0 ? spreadSide : (spreadSide == Side.Buy ? Side.Sell : Side.Buy);
		}

		/// <summary>
		/// The levels a leg order of this side can take, best first: the asks for a buy, the bids
		/// for a sell; the best price alone when the leg has no depth.
		/// </summary>
		private static List<KeyValuePair<Price, uint>> Book(IInstrument instrument, Side side)
		{
			var depth = instrument.Depth;
			var levels = depth == null ? null : (side == Side.Buy ? depth.MergedAsk : depth.MergedBid);
			if( levels != null && levels.Count != 0 )
				return levels.Where( level => level.Key.IsValid && level.Value != 0 ).ToList();
			var best = side == Side.Buy ? instrument.MergedAsk : instrument.MergedBid;
			var quantity = side == Side.Buy ? instrument.MergedAskQuantity : instrument.MergedBidQuantity;
			var book = new List<KeyValuePair<Price, uint>>();
			if( best.IsValid && quantity != 0 )
				book.Add( new KeyValuePair<Price, uint>( best, quantity ) );
			return book;
		}

		/// <summary>
		/// One side of the spread's book (spreadSide Buy gives the asks): the legs' books are
		/// walked together, whole spread lots at a time; a leg left with less than a lot at a level
		/// takes the rest to its next level.
		/// </summary>
		private List<KeyValuePair<Price, uint>> Walk(Side spreadSide)
		{
			int n = _legs.Count;
			var result = new List<KeyValuePair<Price, uint>>();
			var books = new List<KeyValuePair<Price, uint>>[n];
			var at = new int[n];
			var left = new long[n];
			for( int i = 0; i < n; i++ ) {
				books[i] = Book( _legs[i].Instrument, LegSide( i, spreadSide ) );
				if( books[i].Count == 0 )
					return result;
				left[i] = books[i][0].Value;
			}
			for( ; ; ) {
				for( int i = 0; i < n; i++ ) {
					while( left[i] < Lot( i ) ) {
						if( ++at[i] == books[i].Count )
							return result;
						left[i] += books[i][at[i]].Value;
					}
				}
				long lots = long.MaxValue;
				double value = 0;
				for( int i = 0; i < n; i++ ) {
					lots = Math.Min( lots, left[i] / Lot( i ) );
					value += _legs[i].PriceMultiplier * books[i][at[i]].Key.Decimal.Value;
				}
				for( int i = 0; i < n; i++ )
					left[i] -= lots * Lot( i );
				var price = MakePrice( value );
				int last = result.Count - 1;
				if( last >= 0 && result[last].Key == price )
					result[last] = new KeyValuePair<Price, uint>( price, result[last].Value + (uint)lots );
				else
					result.Add( new KeyValuePair<Price, uint>( price, (uint)lots ) );
			}
		}

		/// <summary>
		/// Σ multiplier x the legs' price, NaN when a leg has none.
		/// </summary>
		private double Sum(Func<IInstrument, Price> price)
		{
			double value = 0;
			foreach( var leg in _legs ) {
				var legPrice = price( leg.Instrument );
				value += legPrice.IsValid ? leg.PriceMultiplier * legPrice.Decimal.Value : double.NaN;
			}
			return value;
		}

		private bool SetPrice(ref CachedPrice cache, double value)
		{
			var price = MakePrice( value );
			if( price == cache.Managed )
				return false;
			Native.Price* native = null;
			if( price.IsValid ) {
				native = global::Module1.@new<Native.Price>();
				native->Value = price.Decimal.Value;
			}
			cache.Native.op_Assign( native );
			cache.Managed = price;
			return true;
		}

		/// <summary>
		/// Prices the spread from its legs and tells who listens.
		/// </summary>
		private void Recalculate()
		{
			DepthLists depth;
			bool changed, discoveryChanged;
			lock( _mutex ) {
				if( _disposed )
					return;
				var asks = Walk( Side.Buy );
				var bids = Walk( Side.Sell );
				var none = new KeyValuePair<Price, uint>[0];
				depth = new DepthLists( asks, bids, none, none );
				changed = SetPrice( ref _ask, asks.Count == 0 ? double.NaN : asks[0].Key.Decimal.Value )
					| SetPrice( ref _bid, bids.Count == 0 ? double.NaN : bids[0].Key.Decimal.Value )
					| SetPrice( ref _last, Sum( instrument => instrument.Last ) )
					| SetPrice( ref _settle, Sum( instrument => instrument.Settle ) );
				var askQuantity = asks.Count == 0 ? 0 : asks[0].Value;
				var bidQuantity = bids.Count == 0 ? 0 : bids[0].Value;
				changed |= askQuantity != _askQuantity || bidQuantity != _bidQuantity;
				_askQuantity = askQuantity;
				_bidQuantity = bidQuantity;
				_depth = depth;
				var discoveryState = DiscoveryState;
				discoveryChanged = discoveryState != _discoveryState;
				_discoveryState = discoveryState;
			}
			if( discoveryChanged ) {
				Raise( DiscoveryStateChanged );
				OnPropertyChanged( InstrumentProperties.DiscoveryState );
			}
			if( changed ) {
				foreach( var name in new[] { InstrumentProperties.MergedBid, InstrumentProperties.MergedBidQuantity, InstrumentProperties.MergedAsk,
				                             InstrumentProperties.MergedAskQuantity, InstrumentProperties.Last, InstrumentProperties.Settle, InstrumentProperties.Change } )
					OnPropertyChanged( name );
				Raise( Updated );
			}
			var depthUpdated = DepthUpdated;
			if( depthUpdated != null )
				depthUpdated( this, new InstrumentDepthUpdatedEventArgs( this, depth ) );
		}

		/// <summary>
		/// A leg's market moved: the spread is priced again, its quotes follow and hedges still
		/// owed are sent.
		/// </summary>
		internal void OnLegChanged(int leg)
		{
			Recalculate();
			lock( _mutex ) {
				if( _disposed )
					return;
				foreach( var spreadOrder in _spreadOrders.Values.ToList() ) {
					Hedge( spreadOrder );
					Quote( spreadOrder );
				}
			}
			Flush();
		}

		#region Orders on the spread

		/// <summary>
		/// Takes an order on the spread (one of its own, a limit order) and quotes it on the legs.
		/// </summary>
		public bool NewOrder(Order order)
		{
			SpreadOrder spreadOrder;
			lock( _mutex ) {
				if( _disposed )
					return false;
				spreadOrder = new SpreadOrder( order, _legs.Count );
				_spreadOrders.Add( order, spreadOrder );
				_orders[order.OrderID] = order;
				HookOrderEvents( order );
			}
			var orderAdded = OrderAdded;
			if( orderAdded != null )
				orderAdded( this, new OrderAddedEventArgs( order, false ) );
			order.SetNew( DateTime.Now, order.OrderID.Value );
			order.DoSubmitted();
			SpreadLog.InfoFormat( "{0}: {1} {2} at {3} taken", ShortDescription, order.Side, order.BaseQuantity, order.LimitPrice );
			lock( _mutex )
				Quote( spreadOrder );
			Flush();
			return true;
		}

		/// <summary>
		/// Gives the order a new working quantity and price; its quotes follow. The lots already
		/// filled stay in its base quantity.
		/// </summary>
		public bool ReplaceOrder(Order order, uint quantity, Price price)
		{
			lock( _mutex ) {
				SpreadOrder spreadOrder;
				if( _disposed || !_spreadOrders.TryGetValue( order, out spreadOrder ) || spreadOrder.Cancelling )
					return false;
				var oldBase = spreadOrder.Quantity;
				var newBase = spreadOrder.Quantity = spreadOrder.Done + quantity;
				spreadOrder.Limit = price.Decimal.Value;
				Post( () => order.DoUpdated( newBase, oldBase, quantity, order.WorkingQuantity, price, order.LimitPrice, order.StopPrice, order.StopPrice ) );
				Quote( spreadOrder );
			}
			Flush();
			return true;
		}

		/// <summary>
		/// Pulls the order's quotes; the order is deleted once they are gone. Hedges already sent
		/// stay, so the lots already executed are completed.
		/// </summary>
		public bool CancelOrder(Order order)
		{
			lock( _mutex ) {
				SpreadOrder spreadOrder;
				if( _disposed || !_spreadOrders.TryGetValue( order, out spreadOrder ) || spreadOrder.Cancelling )
					return false;
				CancelQuotes( spreadOrder );
			}
			Flush();
			return true;
		}

		private void CancelQuotes(SpreadOrder spreadOrder)
		{
			spreadOrder.Cancelling = true;
			for( int i = 0; i < _legs.Count; i++ ) {
				var quote = spreadOrder.Quotes[i];
				if( quote != null )
					CancelLegOrder( quote );
			}
			EndCancel( spreadOrder );
		}

		private void CancelLegOrder(Order order)
		{
			var legOrder = _legOrders[order];
			if( legOrder.Cancelling )
				return;
			legOrder.Cancelling = true;
			Post( () => order.Instrument.CancelOrder( order ) );
		}

		/// <summary>
		/// Deletes a cancelled order once its quotes are gone. What its quotes executed is still
		/// hedged and reported; the rest is given up.
		/// </summary>
		private void EndCancel(SpreadOrder spreadOrder)
		{
			if( !spreadOrder.Cancelling || spreadOrder.Deleted || spreadOrder.Quotes.Any( quote => quote != null ) )
				return;
			spreadOrder.Deleted = true;
			spreadOrder.Quantity = (uint)Math.Floor( spreadOrder.Executed + 1e-9 );
			var order = spreadOrder.Order;
			if( spreadOrder.Done >= spreadOrder.Quantity )
				_spreadOrders.Remove( order );
			Post( order.DoDeleted );
			SpreadLog.InfoFormat( "{0}: order {1} cancelled with {2} lots executed", ShortDescription, order.OrderID, spreadOrder.Quantity );
		}

		#endregion

		#region Quotes and hedges

		/// <summary>
		/// The price at which a hedge of the leg can be had: the first level of its book that,
		/// with the levels before it, holds OffsetVolumeMultiplier times the hedge; NaN if none.
		/// </summary>
		private double HedgePrice(int leg, Side side, uint quantity)
		{
			var needed = (double)quantity * _legs[leg].OffsetVolumeMultiplier;
			double seen = 0;
			foreach( var level in Book( _legs[leg].Instrument, side ) ) {
				seen += level.Value;
				if( seen >= needed )
					return level.Key.Decimal.Value;
			}
			return double.NaN;
		}

		/// <summary>
		/// The quote on a leg that makes the spread trade at the order's price when the other legs
		/// are hedged where they can be had, rounded to the leg's tick in the order's favour.
		/// </summary>
		private Price QuotePrice(int leg, SpreadOrder spreadOrder, double lots)
		{
			var side = spreadOrder.Order.Side;
			double rest = 0;
			for( int j = 0; j < _legs.Count; j++ ) {
				if( j != leg )
					rest += _legs[j].PriceMultiplier * HedgePrice( j, LegSide( j, side ), (uint)Math.Ceiling( lots * Lot( j ) ) );
			}
			var multiplier = _legs[leg].PriceMultiplier;
			var value = (spreadOrder.Limit - rest) / multiplier;
			if( double.IsNaN( value ) )
				return Price.Empty;
			var down = (side == Side.Buy) == (multiplier > 0);
			return _legs[leg].Instrument.GetPrice( PriceDecimal.Default( value ), down ? RoundingOption.Down : RoundingOption.Up );
		}

		/// <summary>
		/// Puts the order's quotes where they belong: each active-quoting leg quotes the lots still
		/// to execute; a quote without a price is pulled until the market is back.
		/// </summary>
		private void Quote(SpreadOrder spreadOrder)
		{
			var lots = spreadOrder.Cancelling ? 0 : spreadOrder.Quantity - spreadOrder.Executed;
			for( int i = 0; i < _legs.Count; i++ ) {
				var leg = _legs[i];
				if( !leg.ActiveQuoting )
					continue;
				var quantity = (uint)Math.Max( 0, Math.Floor( lots * Lot( i ) + 1e-9 ) );
				var price = quantity == 0 ? Price.Empty : QuotePrice( i, spreadOrder, lots );
				var quote = spreadOrder.Quotes[i];
				if( quote != null ) {
					if( quote.SimpleStatus != SimpleOrderStatus.Working || quote.IsPending || _legOrders[quote].Cancelling )
						continue;
					if( !price.IsValid )
						CancelLegOrder( quote );
					else if( price != quote.LimitPrice || quantity != quote.WorkingQuantity )
						Post( () => leg.Instrument.ReplaceOrder( quote, quantity, price ) );
				} else if( price.IsValid ) {
					quote = new Order( leg.Instrument, leg.Account, LegSide( i, spreadOrder.Order.Side ), OrderType.Limit, quantity,
					                   OrderSource.Spreader, ShortDescription, price );
					spreadOrder.Quotes[i] = quote;
					Send( quote, new LegOrder { Parent = spreadOrder, Leg = i, IsQuote = true } );
				}
			}
		}

		/// <summary>
		/// Sends what the executed lots still owe each leg, at the price the leg can be had,
		/// paying up PayUpIncrements ticks; what a leg's quotes filled beyond them is sent back so.
		/// </summary>
		private void Hedge(SpreadOrder spreadOrder)
		{
			var side = spreadOrder.Order.Side;
			for( int j = 0; j < _legs.Count; j++ ) {
				var owed = (uint)Math.Floor( spreadOrder.Executed * Lot( j ) + 1e-9 );
				if( owed == spreadOrder.Committed[j] )
					continue;
				var back = owed < spreadOrder.Committed[j];
				var quantity = back ? spreadOrder.Committed[j] - owed : owed - spreadOrder.Committed[j];
				var leg = _legs[j];
				var legSide = LegSide( j, back == (side == Side.Buy) ? Side.Sell : Side.Buy );
				var market = HedgePrice( j, legSide, quantity );
				if( double.IsNaN( market ) ) {
					SpreadLog.WarnFormat( "{0}: hedge of {1} on {2} waits for a market", ShortDescription, quantity, leg.Instrument.ShortDescription );
					continue;
				}
				var price = leg.Instrument.GetPrice( leg.Instrument.GetPrice( PriceDecimal.Default( market ), RoundingOption.Nearest ),
				                                     legSide == Side.Buy ? leg.PayUpIncrements : -leg.PayUpIncrements );
				spreadOrder.Committed[j] = owed;
				var hedge = new Order( leg.Instrument, leg.Account, legSide, OrderType.Limit, quantity, OrderSource.Spreader, ShortDescription, price );
				Send( hedge, new LegOrder { Parent = spreadOrder, Leg = j } );
			}
		}

		/// <summary>
		/// Sends a leg order with an MOrder that takes its events into the engine.
		/// </summary>
		private void Send(Order order, LegOrder legOrder)
		{
			var native = global::Module1.@new<Native.MOrder>();
			native->Order.Handle = global::Module1.Root( order );
			native->Instrument = _legInstruments[legOrder.Leg].Ptr;
			var forwarder = new MOrderGC( native );
			native->Forwarder = global::Module1.Root( forwarder );
			LegEvents( legOrder.Leg )._orderWrappers.Add( order, new OrderHandle( native ) );
			_legOrders.Add( order, legOrder );
			foreach( var evt in new[] { OrderEventSubscription.StatusUpdated, OrderEventSubscription.Filled, OrderEventSubscription.Rejected,
			                            OrderEventSubscription.Deleted, OrderEventSubscription.Submitted, OrderEventSubscription.ActionRejected } )
				forwarder.subscribeTo( evt );
			SpreadLog.InfoFormat( "{0}: {1} {2} {3} at {4} on {5}", ShortDescription, legOrder.IsQuote ? "quote" : "hedge", order.Side,
			                      order.BaseQuantity, order.LimitPrice, order.Instrument.ShortDescription );
			Post( () => {
				if( order.Instrument.NewOrder( order ) )
					return;
				// A quote that cannot be sent ends the spread order; a hedge leaves the spread legged.
				SpreadLog.ErrorFormat( "{0}: {1} was not sent", ShortDescription, order );
				lock( _mutex ) {
					Release( order, legOrder );
					if( legOrder.IsQuote )
						CancelQuotes( legOrder.Parent );
				}
			} );
		}

		private MInstrumentGC LegEvents(int leg)
		{
			return (MInstrumentGC)global::Module1.Target( _legInstruments[leg].Ptr->Forwarder );
		}

		#endregion

		#region Events of the leg orders

		internal void OnLegFill(Order order, FillData fill)
		{
			lock( _mutex ) {
				LegOrder legOrder;
				if( _disposed || !_legOrders.TryGetValue( order, out legOrder ) )
					return;
				var spreadOrder = legOrder.Parent;
				int i = legOrder.Leg;
				legOrder.Filled += fill.Quantity;
				if( order.Side == LegSide( i, spreadOrder.Order.Side ) ) {
					spreadOrder.Filled[i] += fill.Quantity;
					spreadOrder.FilledValue[i] += fill.Price.Decimal.Value * fill.Quantity;
				}
				if( legOrder.IsQuote ) {
					spreadOrder.Committed[i] += fill.Quantity;
					spreadOrder.Executed = Math.Min( spreadOrder.Quantity, spreadOrder.Executed + fill.Quantity / (double)Lot( i ) );
				}
				Finish( order, legOrder );
				if( legOrder.IsQuote ) {
					Hedge( spreadOrder );
					Quote( spreadOrder );
				}
				ReportFills( spreadOrder );
			}
			Flush();
		}

		/// <summary>
		/// Fills the spread order with the lots that every leg has filled, up to its quantity, at
		/// Σ multiplier x the legs' average fill prices (lots sent back left out).
		/// </summary>
		private void ReportFills(SpreadOrder spreadOrder)
		{
			uint done = spreadOrder.Quantity;
			double value = 0;
			for( int i = 0; i < _legs.Count; i++ ) {
				done = Math.Min( done, spreadOrder.Filled[i] / (uint)Lot( i ) );
				value += spreadOrder.Filled[i] == 0 ? 0 : _legs[i].PriceMultiplier * spreadOrder.FilledValue[i] / spreadOrder.Filled[i];
			}
			if( done <= spreadOrder.Done )
				return;
			var quantity = done - spreadOrder.Done;
			spreadOrder.Done = done;
			var order = spreadOrder.Order;
			var fill = new FillData( order, order.OrderID + "-" + done, DateTime.Now, quantity, MakePrice( value ) );
			var working = spreadOrder.Cancelling ? 0 : spreadOrder.Quantity - done;
			Post( () => order.ProcessFill( fill, working ) );
			SpreadLog.InfoFormat( "{0}: order {1} filled {2} at {3}", ShortDescription, order.OrderID, quantity, fill.Price );
			if( done >= spreadOrder.Quantity )
				_spreadOrders.Remove( order );
		}

		internal void OnLegOrderChanged(Order order)
		{
			lock( _mutex ) {
				LegOrder legOrder;
				if( !_disposed && _legOrders.TryGetValue( order, out legOrder ) )
					Finish( order, legOrder );
			}
			Flush();
		}

		/// <summary>
		/// Lets a leg order go once it is over and its fills are counted: a quote's leg can be
		/// quoted again, a hedge left unfilled is reported.
		/// </summary>
		private void Finish(Order order, LegOrder legOrder)
		{
			var status = order.SimpleStatus;
			if( (status != SimpleOrderStatus.Finished && status != SimpleOrderStatus.Rejected) || legOrder.Filled < order.FillQuantity )
				return;
			Release( order, legOrder );
			if( legOrder.IsQuote )
				EndCancel( legOrder.Parent );
			else if( legOrder.Filled < order.BaseQuantity ) {
				SpreadLog.ErrorFormat( "{0}: hedge {1} ended with {2} of {3} filled; the spread is legged", ShortDescription, order,
				                       legOrder.Filled, order.BaseQuantity );
			}
		}

		/// <summary>
		/// Forgets a leg order and stops its events; a quote's leg is free to quote again.
		/// </summary>
		private void Release(Order order, LegOrder legOrder)
		{
			_legOrders.Remove( order );
			var wrappers = LegEvents( legOrder.Leg )._orderWrappers;
			wrappers[order].Dispose();
			wrappers.Remove( order );
			if( legOrder.IsQuote )
				legOrder.Parent.Quotes[legOrder.Leg] = null;
		}

		internal void OnLegOrderSubmitted(Order order)
		{
			SpreadLog.DebugFormat( "{0}: {1} submitted", ShortDescription, order );
		}

		internal void OnLegOrderActionRejected(OrderActionRejectedEventArgs e)
		{
			SpreadLog.WarnFormat( "{0}: {1} of {2} rejected: {3}", ShortDescription, e.OrderAction, e.Order, e.Message );
		}

		internal void OnLegOrderRejected(Order order, string message)
		{
			SpreadLog.ErrorFormat( "{0}: {1} rejected: {2}", ShortDescription, order, message );
			OnLegOrderChanged( order );
		}

		#endregion
	}
}
