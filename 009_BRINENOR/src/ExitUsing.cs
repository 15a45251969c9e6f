using System;

namespace BRINENOR
{
    /// <summary>
    /// Class ExitUsing
    /// </summary>
    public sealed class ExitUsing : IDisposable
    {
        /// <summary>
        /// This is a multicast delegate. Actions run in the order they were added.
        /// </summary>
        private Action _exit;

        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        public ExitUsing(Action exit)
        {
            if(exit == null)
            {
                throw new ArgumentNullException("exit");
            }

            _exit = exit;
        }

        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        public ExitUsing(Action exit0, params Action[] exits)
        {
            if(exit0 == null)
            {
                throw new ArgumentNullException("exit0");
            }

            if(exits != null)
            {
                _exit += exit0;
                foreach(var e in exits)
                {
                    if(e != null)
                    {
                        _exit += e;
                    }
                }
            }
            else
            {
                _exit = exit0;
            }
        }

        /// <summary>
        /// Adds an element.
        /// </summary>
        public void Add(Action x)
        {
            // Add and Remove can leave _exit null, and Dispose then runs no action.
            _exit += x;
        }

        /// <summary>
        /// Removes an element.
        /// </summary>
        public void Remove(Action x)
        {
            _exit -= x;
        }

        /// <summary>
        /// Releases all resources used within ExitUsing.
        /// </summary>
        public void Dispose()
        {
            if(_exit != null)
            {
                _exit();
            }
        }
    }
}
