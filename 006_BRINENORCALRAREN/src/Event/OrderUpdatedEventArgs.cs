/*
 * Event data for a changed order that carries each amended value beside its previous one, base and
 * working quantity as unsigned counts and limit and stop price, so a handler can see what moved by
 * comparing the pairs.
 */
using System;
using System.Security;

namespace BRINENOR.CALRAREN.Event
{
    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    public class OrderUpdatedEventArgs : OrderEventArgs
    {
        public uint BaseQuantity { get; private set; }

        public uint OldBaseQuantity { get; private set; }

        public uint WorkingQuantity { get; private set; }

        public uint OldWorkingQuantity { get; private set; }
        
        public Price LimitPrice { get; private set; }

        public Price OldLimitPrice { get; private set; }

        public Price StopPrice { get; private set; }

        public Price OldStopPrice { get; private set; }

        /// <summary>
        /// Arguments come in new-then-old pairs; swapping the order of a pair swaps what handlers
        /// see as before and after.
        /// </summary>
        public OrderUpdatedEventArgs(Order order, uint baseQuantity, uint oldBaseQuantity, uint workingQuantity, uint oldWorkingQuantity, Price limitPrice, Price oldLimitPrice, Price stopPrice, Price oldStopPrice)
            : base(order)
        {
            BaseQuantity = baseQuantity;
            OldBaseQuantity = oldBaseQuantity;
            WorkingQuantity = workingQuantity;
            OldWorkingQuantity = oldWorkingQuantity;
            LimitPrice = limitPrice;
            OldLimitPrice = oldLimitPrice;
            StopPrice = stopPrice;
            OldStopPrice = oldStopPrice;
        }
    }
}
