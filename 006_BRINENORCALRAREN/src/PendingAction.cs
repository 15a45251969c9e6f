/*
 * Holds one requested order action with its price, quantity and request time, all set once by the
 * constructor and read-only to other code.
 */
using BRINENOR.CALRAREN.Enumeration;
using System;
using System.Security;

namespace BRINENOR.CALRAREN
{
    [SuppressUnmanagedCodeSecurity]
    public class PendingAction
    {
        public OrderAction Action
        {
            get;
            private set;
        }

        public Price Price
        {
            get;
            private set;
        }

        public uint Quantity
        {
            get;
            private set;
        }

        public DateTime ActionRequestTime
        {
            get;
            private set;
        }

        /// <summary>
        /// Stores each argument as given, with no checks, so a zero quantity or a default time is
        /// kept unchanged.
        /// </summary>
        public PendingAction(OrderAction action, Price price, uint quantity, DateTime actionRequestTime)
        {
            Action = action;
            Price = price;
            Quantity = quantity;
            ActionRequestTime = actionRequestTime;
        }
    }
}
