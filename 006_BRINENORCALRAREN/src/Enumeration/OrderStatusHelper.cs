/*
 * Extension tests on an OrderStatus flag value: each checks one bit with HasFlag, and the combined
 * test is true when either the working or the pending bit is set.
 */
namespace BRINENOR.CALRAREN.Enumeration
{
    public static class OrderStatusHelper
    {
        public static bool IsWorking(this OrderStatus @this)
        {
            return @this.HasFlag(OrderStatus.Working);
        }

        public static bool IsPending(this OrderStatus @this)
        {
            return @this.HasFlag(OrderStatus.Pending);
        }

        public static bool IsWorkingOrPending(this OrderStatus @this)
        {
            return @this.IsWorking() || @this.IsPending();
        }
    }
}
