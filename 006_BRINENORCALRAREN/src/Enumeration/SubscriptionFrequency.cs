using System.Reactive.Disposables;
using System.Security;

namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Subscription frequency.
    /// </summary>
    public enum SubscriptionFrequency : int
    {
        /// <summary>
        /// Lowest frequency.
        /// </summary>
        Lowest = 1,

        /// <summary>
        /// Low frequency.
        /// </summary>
        Low = 2,

        /// <summary>
        /// Normal frequency.
        /// </summary>
        Normal = 3,

        /// <summary>
        /// High frequency.
        /// </summary>
        High = 4,

        /// <summary>
        /// Highest frequency.
        /// </summary>
        Highest = 5,

        /// <summary>
        /// No data wanted.
        /// </summary>
        Inactive = 0
    }
}
