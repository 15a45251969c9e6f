// Stand-in for the trading gateway's API that part 014 drives (the XTAPI type library, a COM server
// that cannot be had here). It is compiled into the XTAPI adapter assembly. This file holds the
// gateway itself: the instruments and customers read from gateway.txt beside the assembly, prices
// and depth that move on a timer, the order book, and fills when a price crosses a working order.
// Every event is posted to the dispatcher of the thread that created the object raising it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using BRINENOR.GK3.Adapters.XTAPI_Adapter;

namespace XTAPI
{
    internal sealed class SimInstrument
    {
        public string Exchange, ProdType, Product, Contract, ExpiryText, CallPut;
        public decimal Tick;
        public int Decimals;
        public decimal? Strike;
        public DateTime? Expiration;
        public bool Opened;
        public int Bid, Ask, Last, Settle, Open, High, Low, BidQty, AskQty, LastQty, Volume;

        public string SeriesKey { get { return string.Join("|", Exchange, ProdType, Product, Contract); } }

        public decimal ToTicks(object value)
        {
            if (value is int) return (int)value;
            decimal price;
            if (!(value is string))
                price = Convert.ToDecimal(value, CultureInfo.InvariantCulture);
            else if (!decimal.TryParse((string)value, NumberStyles.Number, CultureInfo.InvariantCulture, out price))
                throw new System.Runtime.InteropServices.COMException("Not a price: " + value); // as the gateway's own objects fail
            return price / Tick;
        }

        public object Format(int? ticks, string outType)
        {
            if (ticks == null) return null;
            switch (outType)
            {
                case "$": return (ticks.Value * Tick).ToString("F" + Decimals, CultureInfo.InvariantCulture);
                case "#": return (double)(ticks.Value * Tick);
                default: return ticks.Value;
            }
        }

        public bool IsOnTick(object price)
        {
            try { return ToTicks(price) % 1 == 0; }
            catch (FormatException) { return false; }
        }
    }

    internal sealed class SimOrder
    {
        public string Key, Customer, OrderType, Msg;
        public SimInstrument Instrument;
        public TTInstrObj InstrObj;
        public ITTCustomerProfile Account;
        public bool IsBuy, IsStop, IsGTC, IsGTD, Triggered;
        public int Qty, Wrk, Filled, Limit, Stop;
        public TTOrdStatus Status = TTOrdStatus.OK;
        public DateTime? Expiry;
        public DateTime Entered = DateTime.Now;

        public bool IsWorking { get { return Status == TTOrdStatus.OK && Wrk > 0; } }

        public TTOrderObj Snapshot()
        {
            bool isLimit = OrderType == "L";
            var values = new Dictionary<string, object>
            {
                { "Qty", Qty }, { "Wrk", Wrk }, { "OrdStatus&", (int)Status },
                { "Price$", isLimit ? Instrument.Format(Limit, "$") : null }, { "Price#", isLimit ? Instrument.Format(Limit, "#") : 0.0 },
                { "Stop$", IsStop ? Instrument.Format(Stop, "$") : "" }, { "Stop#", IsStop ? Instrument.Format(Stop, "#") : 0.0 },
                { "Acct", Account.Acct }, { "AcctType", Account.AcctType }, { "FFT1", Customer }, { "FFT2", Account.FFT2 },
                { "FFT3", Account.FFT3 }, { "GiveUp", Account.GiveUp }, { "IsBuy", IsBuy ? 1 : 0 }, { "OrderType", OrderType },
                { "IsStop", IsStop ? 1 : 0 }, { "IsGTC", IsGTC ? 1 : 0 }, { "IsGTD", IsGTD ? 1 : 0 }, { "Expiry", Expiry },
                { "Date", Entered.Date }, { "Time", Entered }, { "SiteKey", Key }, { "SiteOrderKey", Key }, { "Msg", Msg }
            };
            return new TTOrderObj(this, values);
        }
    }

    /// <summary>
    /// The gateway's state, shared by every object of this stand-in in the process and guarded by
    /// <see cref="Sync"/>.
    /// </summary>
    internal static class Gateway
    {
        public static readonly object Sync = new object();
        public static readonly List<SimInstrument> Instruments = new List<SimInstrument>();
        public static readonly List<CustomerProfile> Customers = new List<CustomerProfile>();
        public static readonly Dictionary<string, SimOrder> Orders = new Dictionary<string, SimOrder>();
        public static readonly List<TTInstrNotify> Notifies = new List<TTInstrNotify>();
        public static readonly List<TTOrderSet> OrderSets = new List<TTOrderSet>();
        /// <summary>
        /// The exchange's answers to new orders, given on the next step.
        /// </summary>
        public static readonly List<Action> Answers = new List<Action>();
        public static readonly TimeSpan Interval = TimeSpan.FromMilliseconds(500);
        private static readonly Random Random = new Random();
        private static Timer _timer;
        private static int _nextOrder, _nextFill;

        static Gateway()
        {
            var file = Path.Combine(Path.GetDirectoryName(typeof(Gateway).Assembly.Location), "gateway.txt");
            foreach (var line in File.ReadAllLines(file).Where(x => x.Trim().Length > 0 && !x.StartsWith("#")))
            {
                var f = line.Split(';').Select(x => x.Trim()).ToArray();
                if (f[0] == "customer")
                {
                    Customers.Add(new CustomerProfile(f[1], f[2], f[3], f[4], f[5], f[6]));
                    continue;
                }
                var start = decimal.Parse(f[6], CultureInfo.InvariantCulture);
                var instrument = new SimInstrument
                {
                    Exchange = f[0], ProdType = f[1], Product = f[2], Contract = f[3],
                    Tick = decimal.Parse(f[4], CultureInfo.InvariantCulture), Decimals = int.Parse(f[5], CultureInfo.InvariantCulture),
                    Expiration = f[7].Length > 0 ? DateTime.ParseExact(f[7], "yyyy-MM-dd", CultureInfo.InvariantCulture) : (DateTime?)null,
                    ExpiryText = f[8], CallPut = f[9], Strike = f[10].Length > 0 ? decimal.Parse(f[10], CultureInfo.InvariantCulture) : (decimal?)null
                };
                instrument.Settle = instrument.Open = instrument.Last = instrument.High = instrument.Low = instrument.Bid = (int)(start / instrument.Tick);
                instrument.Ask = instrument.Bid + 1;
                instrument.BidQty = instrument.AskQty = 10;
                Instruments.Add(instrument);
            }
        }

        public static SimInstrument Find(TTInstrObj obj)
        {
            return Instruments.FirstOrDefault(x => x.Exchange == obj.Exchange && x.ProdType == obj.ProdType && x.Product == obj.Product && x.Contract == obj.Contract);
        }

        public static string NextOrderKey() { return "SIM-" + ++_nextOrder; }

        /// <summary>
        /// Posts the action to the dispatcher; false once that dispatcher has shut down (its owner
        /// is gone). Mono's dispatcher throws NullReferenceException when a post races its shutdown.
        /// </summary>
        public static bool Post(Dispatcher dispatcher, Action action)
        {
            if (dispatcher.HasShutdownStarted) return false;
            try { dispatcher.BeginInvoke(DispatcherPriority.Normal, action); return true; }
            catch (NullReferenceException) { return false; }
        }

        /// <summary>
        /// Values of comma-separated keys: one key gives its value, several an object[].
        /// </summary>
        public static object Values(object keys, Func<string, object> value)
        {
            var names = ((string)keys).Split(',').Select(x => x.Trim()).ToArray();
            lock (Sync)
                return names.Length == 1 ? value(names[0]) : names.Select(value).ToArray();
        }

        public static void Open(SimInstrument instrument)
        {
            instrument.Opened = true;
            if (_timer == null) _timer = new Timer(_ => Step(), null, Interval, Interval);
        }

        private static void Step()
        {
            lock (Sync)
            {
                Answers.ForEach(answer => answer());
                Answers.Clear();
                foreach (var s in Instruments.Where(x => x.Opened))
                {
                    s.Bid = Math.Max(1, s.Bid + Random.Next(-1, 2));
                    s.Ask = s.Bid + 1;
                    s.BidQty = Random.Next(1, 100);
                    s.AskQty = Random.Next(1, 100);
                    if (Random.Next(2) == 0) Trade(s, Random.Next(2) == 0 ? s.Bid : s.Ask, Random.Next(1, 10));
                    Match(s);
                }
                Notifies.RemoveAll(n => !n.Publish());
            }
        }

        private static void Trade(SimInstrument s, int price, int qty)
        {
            s.Last = price;
            s.LastQty = qty;
            s.Volume += qty;
            s.High = Math.Max(s.High, price);
            s.Low = Math.Min(s.Low, price);
        }

        /// <summary>
        /// Fills the working orders of the instrument that the market has reached: a stop once the
        /// price touches it, a market order at once, a limit order when the other side's best price
        /// crosses its limit. A fill takes at most the quantity shown at the best price.
        /// </summary>
        private static void Match(SimInstrument s)
        {
            foreach (var o in Orders.Values.Where(x => x.Instrument == s && x.IsWorking).ToList())
            {
                int price = o.IsBuy ? s.Ask : s.Bid;
                if (o.IsStop && !o.Triggered)
                    o.Triggered = o.IsBuy ? price >= o.Stop : price <= o.Stop;
                if (o.IsStop && !o.Triggered || o.OrderType == "L" && (o.IsBuy ? price > o.Limit : price < o.Limit))
                    continue;
                int qty = Math.Min(o.Wrk, o.IsBuy ? s.AskQty : s.BidQty);
                if (qty == 0)
                    continue;
                if (o.IsBuy) s.AskQty -= qty; else s.BidQty -= qty;
                Trade(s, price, qty);
                var old = o.Snapshot();
                o.Wrk -= qty;
                o.Filled += qty;
                if (o.Wrk == 0) o.Status = TTOrdStatus.XTFilled;
                var now = DateTime.Now;
                var fill = new TTFillObj(o.InstrObj, new Dictionary<string, object>
                {
                    { "IsSOD", 0 }, { "SiteOrderKey", o.Key }, { "FillKey", "FILL-" + ++_nextFill }, { "DateExec", now.Date }, { "TimeExec", now },
                    { "Qty", qty }, { "Price$", s.Format(price, "$") }, { "Price#", s.Format(price, "#") }, { "FFT1", o.Customer },
                    { "IsBuy", o.IsBuy ? 1 : 0 }, { "OrderType", o.OrderType }, { "Date", now.Date }, { "Time", now }, { "Partial", o.Wrk > 0 ? "P" : "F" }
                });
                var state = o.Wrk > 0 ? enumOrderNotifyState.ORD_STATE_WORKING : enumOrderNotifyState.ORD_STATE_COMPLETED;
                Raise(set => set.RaiseFill(fill, o.Snapshot(), old, o.Key, state, qty));
            }
        }

        /// <summary>
        /// Hands an order event to every open order set.
        /// </summary>
        public static void Raise(Func<TTOrderSet, bool> raise)
        {
            OrderSets.RemoveAll(set => !raise(set));
        }
    }
}
