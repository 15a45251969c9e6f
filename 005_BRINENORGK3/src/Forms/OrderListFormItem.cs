/*
 * Wraps one order as a row object for a Windows Forms grid, copying the order's fields into its
 * own properties and raising PropertyChanged when they change. Setting Order detaches from the
 * previous order, attaches to the new one's PropertyChanged and refreshes every copied value
 * through UpdateProperties. Later order events refresh only the fields that match the event's
 * property name. The notifying setters compare old and new values and raise only on a real change,
 * and each raise goes through SynchroneInvokeHelper.PostOrExecute with the owner control. When the
 * owner is disposed, the item disposes itself, which clears Order and resets the fields to their
 * defaults.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Security;
using System.Runtime.InteropServices;

using CALRAREN = BRINENOR.CALRAREN;
using GK3 = BRINENOR.GK3;

using BRINENOR.GK3;

namespace BRINENOR.GK3.Forms {
    /// <summary>
    /// This class represents items for Orders list. Pass it as datasource for Orders DataGridView
    /// </summary>
    [SuppressUnmanagedCodeSecurity()]
    internal sealed class OrderListFormItem : INotifyPropertyChanged, IDisposable {

        #region ctor
        /// <summary>
        ///     Constructor Order list item
        /// </summary>
        /// <param name="order">A base order for dispay</param>
        /// <param name="owner">Owner for synchronize invoke</param>
        public OrderListFormItem(CALRAREN.Order order, Control owner) {
            // _owner is assigned before Order because setting Order runs UpdateProperties, whose
            // setters raise events through OnPropertyChanged, and that method hands _owner to
            // PostOrExecute.
            _owner = owner;
            // Ties the item's lifetime to the control, so closing the grid's owner detaches the
            // item from its order without a separate Dispose call.
            _owner.Disposed += Owner_Disposed;
            // Goes through the Order setter, so the item subscribes to the order's PropertyChanged
            // and fills every field at once.
            Order = order;
        }

        private void Owner_Disposed(object sender, EventArgs e) {
            Dispose();
        }

        /// <summary>
        /// Refreshes every mirrored field from the current order in one pass, and is called from
        /// the Order setter on every assignment. Each notifying setter raises only when its value
        /// actually differs, so a refresh with unchanged data raises nothing.
        /// </summary>
        public void UpdateProperties() {
            // A null order resets every field to its empty value: Unknown enums, default times,
            // Price.Empty prices and zero quantities. IsStale is set to true rather than false.
            if (_order == null) {
                ID = null;
                NativeOrderID = null;
                Type = CALRAREN.Enumeration.OrderType.Unknown;
                StrategyName = null;
                Source = CALRAREN.Enumeration.OrderSource.Unknown;
                Account = default( CALRAREN.Account );
                Instrument = null;

                TimeInForce = CALRAREN.Enumeration.TimeInForce.Unknown;
                Side = CALRAREN.Enumeration.Side.Unknown;
                SendTime = default( DateTime );
                Expiry = default( DateTime );
                IsStale = true;
                Status = CALRAREN.Enumeration.OrderStatus.Unknown;
                ChangeTime = default( DateTime );
                LimitPrice = CALRAREN.Price.Empty;
                OrderQuantity = 0;
                WorkingQuantity = 0;
                FillQuantity = 0;
                StopPrice = CALRAREN.Price.Empty;
                // This early return keeps the block below, which dereferences _order, from running
                // when there is no order.
                return;
            } else {
                ID = _order.OrderID.Value;
                NativeOrderID = _order.NativeOrderID;
                Type = _order.Type;
                StrategyName = _order.SourceName;
                Source = _order.Source;
                Account = _order.Account;
                Instrument = _order.Instrument;

                TimeInForce = _order.TimeInForce;
                Side = _order.Side;
                SendTime = _order.SendTime;
                Expiry = _order.Expiry;
                // Sets IsStale from the order. Status is assigned on the next line, separately.
                UpdateStaleStatus();
                Status = _order.Status;
                ChangeTime = _order.ChangeTime;
                LimitPrice = _order.LimitPrice;
                OrderQuantity = _order.BaseQuantity;
                WorkingQuantity = _order.WorkingQuantity;
                FillQuantity = _order.FillQuantity;
                StopPrice = _order.StopPrice;
            }

            {

                // The enclosing braces only scope ext. If the instrument implements
                // IInstrumentGreek and reports a non-null Underlying, that underlying is used. In
                // every other case, including a plain instrument, the order's own instrument is
                // stored.
                var ext = _order.Instrument as CALRAREN.IInstrumentGreek;
                if ( ext == null || ext.Underlying == null ) {
                    Underlying = _order.Instrument;
                } else {
                    Underlying = ext.Underlying;
                }
            }
        }


        #endregion //ctor

        /// <summary>
        /// If related to an option (directly or indirectly through a position) then the underlying instrument specified (otherwise null)
        /// </summary>
        public CALRAREN.IInstrument Underlying { get; private set; }

        /// <summary>
        /// Release all resources of item.
        /// </summary>
        public void Dispose() {
            // Assigning null through the setter unsubscribes from the order's PropertyChanged and
            // runs UpdateProperties on the null branch, which may raise change events for every
            // field that leaves a non-default value.
            Order = null;
        }

        #region public BRINENOR.CALRAREN.Order Order
        /// <summary> Order </summary>
        public CALRAREN.Order Order {
            get { return _order; }
            set {
                // The old order is detached before the field is replaced, so the item listens to
                // at most one order, and a replaced order no longer pushes updates into this row.
                if ( _order != null ) {
                    _order.PropertyChanged -= _order_PropertyChanged;
                }
                _order = value;
                if ( _order != null ) {
                    _order.PropertyChanged += _order_PropertyChanged;
                }
                // Runs even when the same order is assigned again. In that case the handler is
                // removed and re-added, and all fields are re-read.
                UpdateProperties();
            }
        }
        /// <summary>
        /// Handles change events from the subscribed order by copying only the named property. The
        /// case labels reuse this class's name constants, so they match only if the order raises
        /// the same strings.
        /// </summary>
        private void _order_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            // Reads the field once into a local, so the rest of the handler works on one reference
            // even if Order is reassigned meanwhile.
            var order = _order;
            if ( order == null ) return;
            // Names not listed here, for example SendTime or Type, are ignored. Those fields
            // refresh only when Order is assigned again.
            switch ( e.PropertyName ) {
                case StatusPropertyName:
                // A change to either Status or IsStale refreshes both values. For example, an
                // IsStale event also re-reads Status, but the Status setter raises nothing if the
                // status is unchanged.
                case IsStalePropertyName:
                Status = order.Status;
                UpdateStaleStatus();
                break;
                case ChangeTimePropertyName:
                ChangeTime = order.ChangeTime;
                break;
                case LimitPricePropertyName:
                LimitPrice = order.LimitPrice;
                break;
                // The order's BaseQuantity is mirrored under this item's OrderQuantity name. No
                // constant exists for it, so the literal must match the order's own property name.
                case "BaseQuantity":
                OrderQuantity = order.BaseQuantity;
                break;
                case WorkingQuantityPropertyName:
                WorkingQuantity = order.WorkingQuantity;
                break;
                case FillQuantityPropertyName:
                FillQuantity = order.FillQuantity;
                break;
                case StopPricePropertyName:
                StopPrice = order.StopPrice;
                break;
            }
        }
        #endregion

        #region public string NativeOrderID
        /// <summary> Native order ID. For Native order types exchange order id will be specified </summary>
        public string NativeOrderID { get; private set; }


        #endregion
        #region Source
        /// <summary>        Order source        </summary>
        public CALRAREN.Enumeration.OrderSource Source { get; private set; }


        #endregion

        #region public BRINENOR.CALRAREN.Account Account

        /// <summary> Account </summary>
        public CALRAREN.Account Account { get; private set; }


        #endregion
        #region public string InstrumentDescription

        /// <summary> Description </summary>
        public string InstrumentDescription { get; private set; }

        #endregion

        #region public BRINENOR.CALRAREN.Enums.Side Side
        /// <summary> Side </summary>
        public CALRAREN.Enumeration.Side Side { get; private set; }
        #endregion

        #region public BRINENOR.CALRAREN.Enums.TimeInForce TimeInForce
        /// <summary> TimeInForce </summary>
        public CALRAREN.Enumeration.TimeInForce TimeInForce { get; private set; }
        #endregion

        #region Expiry
        /// <summary>
        /// Expiration date of order or native order
        /// </summary>
        public DateTime Expiry { get; set; }
        #endregion

        #region Non-reactive properties

        /// <summary> Instrument Source </summary>
        public string InstrumentSource {
            get { return _instrumentSource; }
            private set {
                if ( _instrumentSource == value )
                    return;
                _instrumentSource = value;
                OnPropertyChanged( IDPropertyName );
            }
        }
        private string _instrumentSource;

        /// <summary> Order ID. Internal OMS order ID. </summary>
        public string ID {
            get { return _ID; }
            private set {
                if ( _ID == value )
                    return;
                _ID = value;
                OnPropertyChanged( IDPropertyName );
            }
        }
        private string _ID;
        /// <summary> Order type </summary>
        public CALRAREN.Enumeration.OrderType Type {
            get { return _Type; }
            private set {
                if ( _Type == value )
                    return;
                _Type = value;
                OnPropertyChanged( TypePropertyName );
            }
        }
        private CALRAREN.Enumeration.OrderType _Type;

        /// <summary> Order Send Time </summary>
        public DateTime SendTime {
            get { return _SendTime; }
            private set {
                if ( _SendTime == value )
                    return;
                _SendTime = value;
                OnPropertyChanged( SendTimePropertyName );
            }
        }
        private DateTime _SendTime;
        /// <summary> Instrument Type </summary>
        public CALRAREN.Enumeration.InstrumentType InstrumentType {
            get { return _InstrumentType; }
            private set {
                if ( _InstrumentType == value )
                    return;
                _InstrumentType = value;
                OnPropertyChanged( InstrumentTypePropertyName );
            }
        }
        private CALRAREN.Enumeration.InstrumentType _InstrumentType;

        /// <summary> Strategy Name </summary>
        public string StrategyName {
            get { return _strategyName; }
            private set {
                if ( _strategyName == value )
                    return;

                _strategyName = value;
                OnPropertyChanged( StrategyNamePropertyName );
            }
        }
        private string _strategyName;

        /// <summary>
        ///     Order instrument
        /// </summary>
        public CALRAREN.IInstrument Instrument {
            // Order instrument. This setter has no equality check, so each assignment re-reads the
            // description, source and type. The InstrumentSource and InstrumentType setters still
            // skip raising when their values are unchanged.
            get { return _instrument; }
            private set {
                _instrument = value;
                if ( _instrument != null ) {
                    InstrumentDescription = _instrument.ShortDescription;
                    InstrumentSource = _instrument.Source;
                    InstrumentType = _instrument.Type;
                } else {
                    // On null, the description and source are cleared. InstrumentType is not
                    // touched here.
                    InstrumentDescription = null;
                    InstrumentSource = null;
                }
            }
        }
        private CALRAREN.IInstrument _instrument;

        /// <summary> Is order stale </summary>
        private void UpdateStaleStatus() {
            // Reads Order, so callers must ensure an order is set. UpdateProperties calls this
            // only in its non-null branch, and the event handler calls it only after seeing a
            // non-null order.
            IsStale = Order.IsStale;
            OnPropertyChanged( InstrumentSourcePropertyName );
        }

        /// <summary>
        ///     Is order stale
        /// </summary>
        public bool IsStale {
            get { return _isStale; }
            private set {
                // The same compare-then-raise pattern is used by every notifying property below.
                // For example, setting FillQuantity from 5 to 5 returns here with no event, and 5
                // to 7 raises one FillQuantity event.
                if ( _isStale == value )
                    return;
                _isStale = value;
                OnPropertyChanged( IsStalePropertyName );
            }
        }
        private bool _isStale;

        #endregion

        #region Implementation of IItem

        #region public BRINENOR.CALRAREN.Order.Enums.OrderStatus Status
        /// <summary>
        ///     Order status
        /// </summary>
        public CALRAREN.Enumeration.OrderStatus Status {
            get { return _status; }
            private set {
                if ( _status == value )
                    return;
                _status = value;
                OnPropertyChanged( StatusPropertyName );
            }
        }
        private CALRAREN.Enumeration.OrderStatus _status;
        #endregion
        #region public System.DateTime ChangeTime
        /// <summary>
        /// The Change Time of the order
        /// </summary>
        public DateTime ChangeTime {
            get { return _changeTime; }
            private set {
                if ( _changeTime == value )
                    return;
                _changeTime = value;
                OnPropertyChanged( ChangeTimePropertyName );
            }
        }
        private DateTime _changeTime;

        #endregion
        #region public BRINENOR.CALRAREN.Price LimitPrice
        /// <summary>
        /// LimitPrice for limit order
        /// </summary>
        public CALRAREN.Price LimitPrice {
            get { return _limitPrice; }
            private set {
                if ( _limitPrice == value )
                    return;
                _limitPrice = value;
                OnPropertyChanged( LimitPricePropertyName );
            }
        }
        private CALRAREN.Price _limitPrice;
        #endregion
        #region public uint OrderQuantity
        /// <summary>
        ///     Order Quantity
        /// </summary>
        public uint OrderQuantity {
            get { return _orderQuantity; }
            private set {
                if ( _orderQuantity == value )
                    return;
                _orderQuantity = value;
                OnPropertyChanged( OrderQuantityPropertyName );
            }
        }
        private uint _orderQuantity;
        #endregion
        #region public uint WorkingQuantity
        /// <summary>
        ///     WorkingQuantity
        /// </summary>
        public uint WorkingQuantity {
            get { return _workingQuantity; }
            private set {
                if ( _workingQuantity == value )
                    return;
                _workingQuantity = value;
                OnPropertyChanged( WorkingQuantityPropertyName );
            }
        }
        private uint _workingQuantity;
        #endregion
        #region public uint FillQuantity
        /// <summary>
        ///  Quantity filled
        /// </summary>
        public uint FillQuantity {
            get { return _fillQuantity; }
            private set {
                if ( _fillQuantity == value )
                    return;
                _fillQuantity = value;
                OnPropertyChanged( FillQuantityPropertyName );
            }
        }
        private uint _fillQuantity;
        #endregion
        #region public BRINENOR.CALRAREN.Price StopPrice
        /// <summary>
        /// Stop price for stop order
        /// </summary>
        public CALRAREN.Price StopPrice {
            get { return _stopPrice; }
            private set {
                if ( _stopPrice == value )
                    return;
                _stopPrice = value;
                OnPropertyChanged( StopPricePropertyName );
            }
        }
        private CALRAREN.Price _stopPrice;
        #endregion

        #endregion

        #region Property names

        /// <summary>
        /// These names are raised in PropertyChanged events. Several are also the keys matched
        /// against the order's own event names in _order_PropertyChanged, so changing one alters
        /// both what this item reports and which order change it reacts to.
        /// </summary>
        public const string UnderlyingPropertyName = "Underlying";
        public const string InstrumentSourcePropertyName = "InstrumentSource";
        public const string IDPropertyName = "ID";
        public const string TypePropertyName = "Type";
        public const string SendTimePropertyName = "SendTime";
        public const string InstrumentTypePropertyName = "InstrumentType";
        public const string StrategyNamePropertyName = "StrategyName";

        public const string IsStalePropertyName = "IsStale";
        public const string StatusPropertyName = "Status";
        public const string ChangeTimePropertyName = "ChangeTime";
        public const string LimitPricePropertyName = "LimitPrice";
        public const string OrderQuantityPropertyName = "OrderQuantity";
        public const string WorkingQuantityPropertyName = "WorkingQuantity";
        public const string FillQuantityPropertyName = "FillQuantity";
        public const string StopPricePropertyName = "StopPrice";

        #endregion

        #region Data Members

        /// <summary>
        /// The control whose Disposed event disposes this item. It is also passed to PostOrExecute
        /// for every raised event.
        /// </summary>
        private readonly Control _owner;
        /// <summary>
        /// The order currently mirrored. It is changed only through the Order setter, which keeps
        /// the event subscription in step with this field.
        /// </summary>
        private CALRAREN.Order _order;

        #endregion

        /// <summary>
        /// Raises PropertyChanged for one name, routed through SynchroneInvokeHelper.PostOrExecute
        /// together with the owner control.
        /// </summary>
        void OnPropertyChanged( string propertyName ) {
            // The delegate is copied before use, so a handler removed after this point still
            // receives this raise. With no subscribers, nothing is sent to the helper.
            var handler = PropertyChanged;
            if ( handler == null ) return;
            SynchroneInvokeHelper.PostOrExecute( _owner, () => {
                // An ArgumentOutOfRangeException thrown by a subscriber is swallowed. Any other
                // exception leaves the delegate.
                try {
                    handler( this, new PropertyChangedEventArgs( propertyName ) );
                } catch ( ArgumentOutOfRangeException ) {
                }
            } );
        }

        /// <summary>
        ///     This event is thrown when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
    }


}
