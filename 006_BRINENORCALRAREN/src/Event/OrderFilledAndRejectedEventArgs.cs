/*
 * Three event payloads that each pass the order to OrderEventArgs and add read-only details: a
 * rejected order action with its simple status and message, a fill with its FillData, and a plain
 * rejection with a message.
 */
using System;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN.Event
{
    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    public class OrderActionRejectedEventArgs : OrderEventArgs
    {
        public SimpleOrderStatus SimpleOrderStatus { get; private set; }

        public OrderAction OrderAction { get; private set; }

        public string Message { get; private set; }

        public OrderActionRejectedEventArgs(Order order, SimpleOrderStatus simpleOrderStatus, OrderAction orderAction, string message)
            : base(order)
        {
            SimpleOrderStatus = simpleOrderStatus;
            OrderAction = orderAction;
            Message = message;
        }
    }

    /// <summary>
    /// Side, quantity, price and time of the fill are read from FillData, whose Side is the order's
    /// side copied when that FillData was built.
    /// </summary>
    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    public class OrderFilledEventArgs : OrderEventArgs
    {
        public FillData FillData { get; private set; }

        public OrderFilledEventArgs(Order order, FillData fillData)
            : base(order)
        {
            FillData = fillData;
        }
    }

    [Serializable]
    [SuppressUnmanagedCodeSecurity]
    public class OrderRejectedEventArgs : OrderEventArgs
    {
        public string Message { get; private set; }

        public OrderRejectedEventArgs(Order order, string message)
            : base(order)
        {
            Message = message;
        }
    }
}
