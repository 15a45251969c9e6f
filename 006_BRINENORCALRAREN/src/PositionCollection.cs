using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// An abstraction around concurrency controls and basic management for a collection of position
    /// data, organized by `Account' objects since they control a level of position/market risk.
    /// </summary>
    public class PositionCollection : IEnumerable<KeyValuePair<Account, Position>>
    {
        /// <summary>
        /// Concurrent storage, so readers and event handlers on different threads can add accounts
        /// without external locking.
        /// </summary>
        private readonly ConcurrentDictionary<Account, Position> _positions = new ConcurrentDictionary<Account, Position>();

        /// <summary>
        /// Obtains the position data for an account. If no data has been stored for this account, a new
        /// default valued set of position data is created.
        /// </summary>
        /// <param name="key">The account to obtain position data about.</param>
        /// <returns>The data for the requested account (never null).</returns>
        public Position this[Account key] => _positions.GetOrAdd(key, _ => new Position());
        /// <summary>
        /// Obtains the list of accounts that we have tracked position for.
        /// </summary>
        public ICollection<Account> Keys => _positions.Keys;
        /// <summary>
        /// Obtains the list of position data.
        /// </summary>
        public ICollection<Position> Values => _positions.Values;

        /// <summary>
        /// Obtains an enumerator to iterate all of the currently tracked accounts and
        /// position data.
        /// </summary>
        /// <returns>An enumerator of account and position info.</returns>
        public IEnumerator<KeyValuePair<Account, Position>> GetEnumerator()
        {
            // The ConcurrentDictionary enumerator reflects a moving view rather than a snapshot,
            // and it does not throw if entries are added while iterating.
            return _positions.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
