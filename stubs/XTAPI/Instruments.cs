// Stand-in for the gateway's instrument objects (see Gateway.cs): TTInstrObj, TTInstrNotify,
// TTDropHandler, and the indexers that stand for the library's named indexed properties.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using BRINENOR.GK3.Adapters.XTAPI_Adapter;

namespace XTAPI
{
    public enum enumObjOpenHint
    {
        OBJ_OPEN_HINT_NOTIFY_FOUND = 1
    }

    /// <summary>
    /// A named indexed property of the library, read as <c>obj.Name[key]</c>.
    /// </summary>
    public sealed class Indexed<TKey, TValue>
    {
        private readonly Func<TKey, TValue> _get;
        internal Indexed(Func<TKey, TValue> get) { _get = get; }
        public TValue this[TKey key] { get { return _get(key); } }
    }

    public sealed class Indexed<T1, T2, T3, TValue>
    {
        private readonly Func<T1, T2, T3, TValue> _get;
        internal Indexed(Func<T1, T2, T3, TValue> get) { _get = get; }
        public TValue this[T1 a, T2 b, T3 c] { get { return _get(a, b, c); } }
    }

    public class TTInstrObj
    {
        private string _alias;
        internal SimInstrument Sim;
        internal readonly List<TTInstrNotify> Notifies = new List<TTInstrNotify>();

        public string Exchange { get; set; }
        public string ProdType { get; set; }
        public string Product { get; set; }
        public string Contract { get; set; }
        public int MergeImpliedsIntoDirect { get; set; }
        public string SeriesKey { get { return Sim == null ? null : Sim.SeriesKey; } }

        /// <summary>
        /// Only a found instrument takes an alias.
        /// </summary>
        public string Alias
        {
            get { return _alias; }
            set
            {
                if (Sim == null) throw new InvalidOperationException("Instrument not found");
                _alias = value;
            }
        }

        /// <summary>
        /// Looks the instrument up and tells every notifier it is attached to whether it was found.
        /// </summary>
        public void Open(int hint)
        {
            lock (Gateway.Sync)
            {
                Sim = Gateway.Find(this);
                if (Sim != null) Gateway.Open(Sim);
                foreach (var notify in Notifies)
                    notify.RaiseFound(this, Sim != null);
            }
        }

        public dynamic this[object keys] { get { return Gateway.Values(keys, Value); } }

        private object Value(string key)
        {
            var s = Sim;
            if (s == null) return null;
            var type = key.Contains("#") ? "#" : key.EndsWith("$") || key.EndsWith("(0)") ? "$" : "&";
            switch (key.TrimEnd('#', '$', '&'))
            {
                case "MIBid": return s.Format(s.Bid, type);
                case "MIAsk": return s.Format(s.Ask, type);
                case "Last": return s.Format(s.Last, type);
                case "Settle": return s.Format(s.Settle, type);
                case "Change": return s.Format(s.Last - s.Settle, type);
                case "High": return s.Format(s.High, type);
                case "Low": return s.Format(s.Low, type);
                case "Open": return s.Format(s.Open, type);
                case "ULimit": case "LLimit": return null;
                case "MIBidQty": return s.BidQty;
                case "MIAskQty": return s.AskQty;
                case "LastQty": return s.LastQty;
                case "Volume": return s.Volume;
                case "Status": return (int)XTInstrumentStatus.Trading;
                case "CallPut": return s.CallPut;
                case "Strike": return s.Strike == null ? (int?)null : (int)(s.Strike * 100);
                case "StrikePrecision": return 100;
                case "ProdType": return (int)Enum.Parse(typeof(TTProductType), "TT_PROD_" + s.ProdType);
                case "ExpirationDate": return s.Expiration;
                case "Expiry": return s.ExpiryText;
                case "PriceDepth(0)": case "PriceDepth#(0)": return Depth(s, type);
                case "IPriceDepth(0)": case "IPriceDepth#(0)": return new object[0, 3];
                default: throw new ArgumentException("Unknown key " + key, "keys");
            }
        }

        /// <summary>
        /// Five levels a side, best first: rows of price, bid quantity and ask quantity.
        /// </summary>
        private static object[,] Depth(SimInstrument s, string type)
        {
            var rows = new object[10, 3];
            for (int i = 0; i < 5; i++)
            {
                rows[2 * i, 0] = s.Format(s.Bid - i, type);
                rows[2 * i, 1] = i == 0 ? s.BidQty : 10 * (i + 1);
                rows[2 * i + 1, 0] = s.Format(s.Ask + i, type);
                rows[2 * i + 1, 2] = i == 0 ? s.AskQty : 10 * (i + 1);
            }
            return rows;
        }

        /// <summary>
        /// A price (ticks, text or number) moved by a number of ticks, given as "&amp;" ticks, "$" text
        /// or "#" number.
        /// </summary>
        public Indexed<object, int, string, dynamic> TickPrice
        {
            get { return new Indexed<object, int, string, dynamic>((value, offset, outType) => Sim.Format((int)Math.Round(Sim.ToTicks(value)) + offset, outType)); }
        }

        public Indexed<object, enumRoundPriceType, string, dynamic> RoundPrice
        {
            get
            {
                return new Indexed<object, enumRoundPriceType, string, dynamic>((value, round, outType) =>
                {
                    var ticks = Sim.ToTicks(value);
                    var rounded = round == enumRoundPriceType.ROUND_UP ? Math.Ceiling(ticks) : round == enumRoundPriceType.ROUND_DOWN ? Math.Floor(ticks) : Math.Round(ticks);
                    return Sim.Format((int)rounded, outType);
                });
            }
        }

        public Indexed<object, dynamic> IsTradablePrice
        {
            get { return new Indexed<object, dynamic>(price => Sim != null && Sim.IsOnTick(price) ? 1 : 0); }
        }
    }

    public class TTInstrNotify
    {
        private readonly Dispatcher _dispatcher = Dispatcher.CurrentDispatcher;
        private readonly List<TTInstrObj> _attached = new List<TTInstrObj>();

        public string UpdateFilter { get; set; }
        public int EnablePriceUpdates { get; set; }
        public int EnableDepthUpdates { get; set; }

        public event _ITTInstrNotifyEvents_OnNotifyFoundEventHandler OnNotifyFound;
        public event _ITTInstrNotifyEvents_OnNotifyNotFoundEventHandler OnNotifyNotFound;
        public event _ITTInstrNotifyEvents_OnNotifyUpdateEventHandler OnNotifyUpdate;
        public event _ITTInstrNotifyEvents_OnNotifyDepthDataEventHandler OnNotifyDepthData;

        /// <summary>
        /// An instrument that is already open gets its depth at once.
        /// </summary>
        public void AttachInstrument(TTInstrObj instrument)
        {
            lock (Gateway.Sync)
            {
                if (!Gateway.Notifies.Contains(this)) Gateway.Notifies.Add(this);
                if (_attached.Contains(instrument)) return;
                _attached.Add(instrument);
                instrument.Notifies.Add(this);
                if (instrument.Sim != null && EnableDepthUpdates != 0)
                    Gateway.Post(_dispatcher, () => OnNotifyDepthData?.Invoke(this, instrument));
            }
        }

        public void DetachInstrument(TTInstrObj instrument)
        {
            lock (Gateway.Sync)
            {
                _attached.Remove(instrument);
                instrument.Notifies.Remove(this);
            }
        }

        public void DetachAllInstruments()
        {
            lock (Gateway.Sync)
                foreach (var instrument in _attached.ToList())
                    DetachInstrument(instrument);
        }

        internal void RaiseFound(TTInstrObj instrument, bool found)
        {
            Gateway.Post(_dispatcher, () =>
            {
                if (found) OnNotifyFound?.Invoke(this, instrument);
                else OnNotifyNotFound?.Invoke(this, instrument);
            });
        }

        /// <summary>
        /// Sends the new prices or depth of the attached open instruments; false once the owner's
        /// thread has ended.
        /// </summary>
        internal bool Publish()
        {
            var open = _attached.Where(x => x.Sim != null).ToList();
            return Gateway.Post(_dispatcher, () =>
            {
                foreach (var instrument in open)
                {
                    if (EnablePriceUpdates != 0) OnNotifyUpdate?.Invoke(this, instrument);
                    if (EnableDepthUpdates != 0) OnNotifyDepthData?.Invoke(this, instrument);
                }
            });
        }
    }

    /// <summary>
    /// Receives instruments dragged from the gateway's own windows, which do not exist here, so
    /// nothing is ever dropped.
    /// </summary>
    public class TTDropHandler : IEnumerable<TTInstrObj>
    {
        private readonly List<TTInstrObj> _dropped = new List<TTInstrObj>();

        public event _ITTDropHandlerEvents_OnNotifyDropEventHandler OnNotifyDrop;

        public void RegisterDropWindow(int hwnd) { }

        public void Reset() { _dropped.Clear(); }

        public IEnumerator<TTInstrObj> GetEnumerator() { return _dropped.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
