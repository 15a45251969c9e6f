/*
 * Holds the process-wide trading state behind one static gate. Start wires a user session into a
 * new AdapterManager, PositionManager, InstrumentSet and OrderSet, sets the active flag and
 * returns a disposable whose Dispose calls Stop. Stop disposes and drops only the adapter manager
 * and clears the flag, so the session, instrument, position and order properties keep returning
 * the objects from the last Start. NextOrderID works only while active and draws from a counter
 * shared by all threads that is not reset by Start or Stop.
 */
using System;
using Nito.Async;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using JALVANEX;

namespace BRINENOR.CALRAREN
{
    public static class Core
    {
        private static UserSession _userSession;
        private static AdapterManager _adapterManager;
        private static InstrumentSet _instrumentSet;
        private static PositionManager _positionManager;
        private static OrderSet _orderSet;
        /// <summary>
        /// Starts at zero, so the first ID is built from 1; only Interlocked.Increment changes it.
        /// </summary>
        private static int _currentOrderID;
        private static bool _isActive;

        public static AdapterManager AdapterManager
        {
            get { return _adapterManager; }
        }

        public static OrderID NextOrderID
        {
            get
            {
                ThrowIfNotStarted();
                // To avoid duplicating an OrderID, this function can be called from multiple
                // threads and it must always provide unique OrderIDs. Let C represent the currentOrderID
                // ( currentOrderID == C ) at the beginning of the function
                // Thread A & B both call Core.NextOrderID 
                // Thread A & B both do currentOrderID = ++currentOrderID (currentOrderID == C+2)
                // Thread A (which starts first) will continue and reset currentOrderID = ++currentOrderID
                // Using Interlocked.Increment resolves this issue
                int order = (int)System.Threading.Interlocked.Increment(ref _currentOrderID);
                // Each character stands for a five-bit value, so the loop writes the number in
                // base 32 with six digits, most significant first, keeping its low 30 bits; for
                // example order 33 gives 000011.
                string byteValues = "0123456789ABCDEFGHIJKLMNOPQRSTUV";
                char[] buffer = new char[6];
                for (int i = (buffer.Length - 1); i >= 0; i--)
                {
                    buffer[i] = byteValues[order & 0x1F];
                    order = order >> 5;
                }
                return new OrderID(new string(buffer));
            }
        }

        public static IDisposable Start(UserSession userSession, ILogManager logManager)
        {
            if (userSession == null)
            {
                throw new ArgumentNullException("userSession");
            }
            // A second Start without a Stop in between is refused, so the shared objects are built
            // once per active period.
            if (_isActive)
            {
                throw new InvalidOperationException("CALRAREN Core already called");
            }
            Log.Manager = logManager;
            _userSession = userSession;
            _adapterManager = new AdapterManager(userSession);
            _positionManager = new PositionManager();
            // Built after both managers it receives, and before the OrderSet that takes it.
            _instrumentSet = new InstrumentSet(_adapterManager, _positionManager);
            _orderSet = new OrderSet(_instrumentSet);
            _isActive = true;
            return new CoreStopper();
        }

        public static void Stop()
        {
            // Returns early when not active, so disposing the stopper again, or calling Stop
            // before Start, does nothing.
            if (!_isActive)
            {
                return;
            }
            _adapterManager.Dispose();
            _adapterManager = null;
            _isActive = false;
        }

        public static bool IsActive
        {
            get { return _isActive; }
        }

        public static bool IsClosed
        {
            get { return !_isActive; }
        }

        public static UserSession UserSession
        {
            get { return _userSession; }
        }

        public static ILogManager LogManager
        {
            get { return Log.Manager; }
            set { Log.Manager = value; }
        }

        public static OrderSet OrderSet
        {
            get { return _orderSet; }
        }

        public static InstrumentSet InstrumentSet
        {
            get { return _instrumentSet; }
        }

        /// <summary>
        /// Same object as InstrumentSet under a second name.
        /// </summary>
        public static InstrumentSet Instruments
        {
            get { return _instrumentSet; }
        }

        public static PositionManager PositionManager
        {
            get { return _positionManager; }
        }

        private static void ThrowIfNotStarted()
        {
            if (!_isActive)
            {
                throw new InvalidOperationException(string.Format("CALRAREN Core not started"));
            }
        }

        private class CoreStopper : IDisposable
        {
            void IDisposable.Dispose()
            {
                Core.Stop();
            }
        }
    }
}
