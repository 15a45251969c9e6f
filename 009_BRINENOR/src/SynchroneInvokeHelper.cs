using System;
using System.ComponentModel;
using System.Threading;

namespace BRINENOR
{
    /// <summary>
    /// provides extension methods for the ISynchronizeInvoke interface
    /// </summary>
    /// <remarks>ISynchronizeInvoke is commonly implemented by classes that raise events that must not be invoked in the wrong thread, like Windows Forms</remarks>
    public static class SynchroneInvokeHelper
    {
        /// <summary>
        /// This method executes on the current thread if a call to it does not need to be marshalled, otherwise it executes on the owner thread
        /// The specifics depend on the implementation of ISynchronizeInvoke. Windows forms and controls do however implement it.
        /// </summary>
        /// <param name="this"></param>
        /// <param name="action"></param>
        public static void SendOrExecute(this ISynchronizeInvoke @this, Action action)
        {
            // Invoke blocks until the owner thread has run the action; exceptions from the action
            // come back to the caller.
            if (@this.InvokeRequired) {
                @this.Invoke(action, new object[] { });
            } else {
                action();
            }
        }
        
        /// <summary>
        /// This method executes on the current thread if a call to it does not need to be marshalled, otherwise it executes on the owner thread
        /// The specifics depend on the implementation of ISynchronizeInvoke. Windows forms and controls do however implement it.
        /// </summary>
        /// <param name="this"></param>
        /// <param name="func"></param>
        /// <returns>the function result</returns>
        public static T SendOrExecute<T>(this ISynchronizeInvoke @this, Func<T> func)
        {
            if (@this.InvokeRequired) {
                // The cast unboxes the result returned as object by Invoke, so T must match the
                // func's return type exactly.
                return (T) @this.Invoke(func, new object[] { });
            }
			return func();
        }
        
        /// <summary>
        /// This method executes on the current thread if a call to it does not need to be marshalled, 
        /// otherwise it returns immediately and the action is scheduled to run on the owner thread
        /// The specifics depend on the implementation of ISynchronizeInvoke. Windows forms and controls do however implement it.
        /// </summary>
        /// <param name="this"></param>
        /// <param name="action"></param>
        public static IAsyncResult PostOrExecute(this ISynchronizeInvoke @this, Action action)
        {
            // When posting, an exception from the action is raised only through EndInvoke, while
            // the inline path throws straight to the caller.
            if (@this.InvokeRequired) {
                return @this.BeginInvoke(action, new object[] { });
            }

            action();
            // The inline path returns a completed result with a null wait handle, so callers must
            // not wait on AsyncWaitHandle.
            return new SyncAsyncResult();
        }
        
        /// <summary>
        /// This is a value type, so the result is boxed when returned as IAsyncResult.
        /// </summary>
        struct SyncAsyncResult : IAsyncResult {
            public object   AsyncState { get { return null; } }
            public WaitHandle AsyncWaitHandle { get { return null; } }
            public bool     CompletedSynchronously { get { return true; } }
            public bool     IsCompleted { get { return true; } }
        }
    }
}
