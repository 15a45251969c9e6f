/*
 * Takes log4net events on the logging thread, queues them, and passes them to its attached
 * appenders from one background thread. Append enqueues each entry and signals an AutoResetEvent.
 * The first AddAppender creates the attached-appender holder and starts the worker, which waits on
 * the event, drains the whole queue and calls the appenders. StopThread sets a shutdown flag and
 * wakes the worker so that it exits. RemoveAllAppenders also joins the worker and drops the
 * holder, so a later AddAppender starts a fresh thread.
 */
using System;
using System.Collections.Concurrent;
using System.Security;
using System.Threading;
using log4net;
using log4net.Appender;
using log4net.Core;
using log4net.Util;

namespace BRINENOR.GK3.Impl
{
    /// <summary>
    /// Avoids the risk of deadlocks and exceptions being lost, but delays log output and can result in out-of-order events.
    /// </summary>
    
#pragma warning disable 1591
    
    [SuppressUnmanagedCodeSecurity]
    public class AsyncForwardingAppender : AppenderSkeleton, IAppenderAttachable, IDisposable
    {
        readonly object _appenderLock = new object();
        /// <summary>
        /// Each entry holds either one event or one batch, matching the two Append overloads.
        /// </summary>
        readonly ConcurrentQueue<LoggingEvents> _eventsQueue = new ConcurrentQueue<LoggingEvents>();
        readonly AutoResetEvent _continuationEvent = new AutoResetEvent(false);
        /// <summary>
        /// Guards _shutdownInvoked and is held by the worker while it drains the queue, so
        /// StopThread waits until the current drain finishes.
        /// </summary>
        readonly object _shutdownMutex = new object();

        AppenderAttachedImpl _appenderAttachedImpl;
        bool _shutdownInvoked;
        Thread _thread;

        protected override void OnClose()
        {
            RemoveAllAppenders();
        }

#pragma warning disable 618
        protected override void Append(LoggingEvent loggingEvent)
        {
            // Fixing partial data and the NDC captures thread-bound values now, on the calling
            // thread, before the worker thread reads the event.
            loggingEvent.Fix |= FixFlags.Partial | FixFlags.Ndc;
            _eventsQueue.Enqueue(new LoggingEvents(loggingEvent));
            _continuationEvent.Set();
        }

        protected override void Append(LoggingEvent[] loggingEvents)
        {
            foreach (var logEvent in loggingEvents)
                logEvent.Fix |= FixFlags.Partial | FixFlags.Ndc;
            _eventsQueue.Enqueue(new LoggingEvents(loggingEvents));
            _continuationEvent.Set();
        }
#pragma warning restore 618

        public virtual void AddAppender(IAppender newAppender)
        {
            if (newAppender == null)
                throw new ArgumentNullException("newAppender");
            lock (_appenderLock) {
                // The holder is null both before the first appender is added and after
                // RemoveAllAppenders. Creating it is what starts a worker, and the shutdown flag
                // is cleared first so that the new thread does not exit at once.
                if (_appenderAttachedImpl == null) {
                    _appenderAttachedImpl = new AppenderAttachedImpl();
                    lock (_shutdownMutex) {
                        _shutdownInvoked = false;
                    }

                    // Start thread that actually calls appenders, but only when there are appenders included.
                    _thread = new Thread(RunThread) {
                        Name = "AsyncForwardingAppender-" + Name,
                        IsBackground = true
                    };
                    _thread.Start(null);
                }
                _appenderAttachedImpl.AddAppender(newAppender);
            }
        }

        public virtual AppenderCollection Appenders
        {
            get {
                lock (_appenderLock) {
                    return _appenderAttachedImpl == null ? AppenderCollection.EmptyCollection : _appenderAttachedImpl.Appenders;
                }
            }
        }

        public virtual IAppender GetAppender(string name)
        {
            lock (_appenderLock) {
                return _appenderAttachedImpl == null || name == null ? null : _appenderAttachedImpl.GetAppender(name);
            }
        }

        public virtual void RemoveAllAppenders()
        {
            lock (_appenderLock) {
                if (_appenderAttachedImpl == null)
                    return;
                // Waits for the worker to exit, so appenders added later start a new thread
                // with _shutdownInvoked cleared.
                StopThread();
                // The Join is skipped when this runs on the worker thread, because a thread cannot
                // wait for its own exit.
                if (_thread != null && _thread != Thread.CurrentThread)
                    _thread.Join();
                _appenderAttachedImpl.RemoveAllAppenders();
                _appenderAttachedImpl = null;
            }
        }

        public virtual IAppender RemoveAppender(IAppender appender)
        {
            lock (_appenderLock) {
                return appender == null || _appenderAttachedImpl == null ? null : _appenderAttachedImpl.RemoveAppender(appender);
            }
        }

        public virtual IAppender RemoveAppender(string name)
        {
            lock (_appenderLock) {
                return name == null || _appenderAttachedImpl == null ? null : _appenderAttachedImpl.RemoveAppender(name);
            }
        }

        /// <summary>
        /// This only signals the worker to stop. Unlike RemoveAllAppenders, it neither waits for
        /// the worker nor detaches the appenders.
        /// </summary>
        public void Dispose()
        {
            StopThread();
        }

        void RunThread(object state)
        {
            // Cannot lock _appenderLock here theoretically since this would cause a deadlock on calling AppenderLoopOnAppenders.
            // Therefore, hold a reference to _appenderAttachedImpl in this thread exclusively. Case [LOGNET-184].
            var appenderAttachedImpl = _appenderAttachedImpl;

            while (true) {
                // wait for the continuation event
                _continuationEvent.WaitOne();

                // Shutdown is checked after each wake-up, before the queue is drained, so events
                // still queued when StopThread runs are not delivered.
                lock (_shutdownMutex) {
                    if (_shutdownInvoked)
                        break;

                    // loop through all the queued messages
                    LoggingEvents entries;
                    // Draining until the queue is empty means that several Appends which set the
                    // event before the worker woke are all handled in one pass, since
                    // AutoResetEvent signals do not accumulate.
                    while (_eventsQueue.TryDequeue(out entries)) {
                        switch (entries.Count) {
                            case 1:
                                appenderAttachedImpl.AppendLoopOnAppenders(entries.Single);
                                break;
                            // A count of 0 comes from an empty array passed to Append, and it is
                            // skipped.
                            case 0:
                                break;
                            default:
                                appenderAttachedImpl.AppendLoopOnAppenders(entries.Multiple);
                                break;
                        }
                    }
                }
            }
        }

        void StopThread()
        {
            lock (_shutdownMutex) {
                if (_shutdownInvoked)
                    return;
                _shutdownInvoked = true;
                _continuationEvent.Set();
            }
        }

        enum LoggingEventsType
        {
            None,
            Single,
            Multiple
        }

        /// <summary>
        /// Carries one queue entry. Count tells whether Single or Multiple is filled.
        /// </summary>
        struct LoggingEvents
        {
            public readonly int Count;
            public readonly LoggingEvent Single;
            public readonly LoggingEvent[] Multiple;

            public LoggingEvents(LoggingEvent single)
            {
                Count = 1;
                Single = single;
                Multiple = null;
            }

            public LoggingEvents(LoggingEvent[] multiple)
            {
                Count = multiple.Length;
                // A one-element array is stored as Single, giving Count 1 and Multiple null, so
                // the worker takes the single-event path.
                if (Count == 1) {
                    Single = multiple[0];
                    Multiple = null;
                } else {
                    Single = null;
                    Multiple = multiple;
                }
            }
        }
    }
    
#pragma warning restore 1591

}
