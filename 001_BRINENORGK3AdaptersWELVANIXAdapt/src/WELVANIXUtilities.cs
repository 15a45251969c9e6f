/*
 * OrderUpdate is a snapshot of a T4 order. ResetFromOrder copies change, status, status detail,
 * volumes and limit and stop ticks from the order's update message, and counts its trades.
 * LocalOrder and Instrument are left for callers to set. WELVANIXQueueAction names two queue
 * actions, New and Change.
 */
using System.Windows;
using T4.API;
using T4;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN;
using System.Windows.Threading;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    class OrderUpdate
    {
        public T4.API.Order WELVANIXOrder;
        T4.OrderStatus _status;
        public T4.OrderChange Change;
        public string StatusDetail;
        public int CurrentVolume;
        public int WorkingVolume;
        public int CurrentLimitTicks;
        public int CurrentStopTicks;
        public BRINENOR.CALRAREN.Order LocalOrder;
        public WELVANIXAdapterInstrument Instrument;
        public int FillCount;

        /// <summary>
        /// Mapped on each read from _status, which only ResetFromOrder sets; after the empty
        /// constructor it holds the enum's default.
        /// </summary>
        public SimpleOrderStatus SimpleStatus
        {
            get { return WELVANIX.GetOrderStatus(_status); }
        }

        public OrderUpdate()
        {
        }

        public OrderUpdate(T4.API.Order welvanixOrder)
        {
            if(welvanixOrder != null)
                ResetFromOrder(welvanixOrder);
        }

        public void ResetFromOrder(T4.API.Order welvanixOrder)
        {
            var msg = welvanixOrder.GetUpdateMessage();
            WELVANIXOrder = welvanixOrder;
            Change = msg.Change;
            _status = msg.Status;
            StatusDetail = msg.StatusDetail;
            CurrentVolume = msg.CurrentVolume;
            WorkingVolume = msg.WorkingVolume;
            CurrentLimitTicks = msg.CurrentLimitTicks;
            CurrentStopTicks = msg.CurrentStopTicks;
            // Counted from the order's trade list at the time of the reset, not kept up to date
            // afterwards.
            FillCount = welvanixOrder.Trades.Trades.Count;
        }
    }

    public enum WELVANIXQueueAction { New, Change };
}
