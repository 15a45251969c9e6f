using T4.API;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    public static partial class T4Extensions
    {
        /// <summary>
        /// The ticks that adding piAdd ticks to a price of zero gives, on the market's own tick grid.
        /// </summary>
        public static int TicksAdd(this Market market, int piAdd)
        {
            return market.TicksAdd(piAdd, 0);
        }

        /// <summary>
        /// Does nothing: calling it reads the expression it is called on, such as a list that loads when first read.
        /// </summary>
        public static void NoOp(this object value)
        {
        }
    }
}
