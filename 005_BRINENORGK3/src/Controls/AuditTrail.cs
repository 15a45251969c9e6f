/*
 * Shows log4net events in a virtual-mode grid, with colors chosen by level and by order side.
 * AttachToLogger registers a Plugin whose Attach hooks a private Appender onto the repository's
 * appender named AuditTrail; each event or batch it receives is queued by Append on the logging
 * thread. Append posts ProcessQueue once until that run starts, and OnHandleCreated drains events
 * that arrived before a handle existed. ProcessQueue turns events into AuditTrailMessage rows in
 * _messages, sets RowCount and stays scrolled to the bottom if it was there; CellValueNeeded and
 * CellFormatting read those rows on demand.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using log4net;
using log4net.Appender;
using log4net.Core;
using log4net.Plugin;
using log4net.Repository;
using log4net.Util;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Controls
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal sealed partial class AuditTrail : UserControl
    {
        /// <summary>
        /// Bridges log4net to the control: Attach adds the inner Appender to the configured
        /// attachable appender, and Shutdown removes it and clears the owner's _plugin so
        /// AttachToLogger can register again.
        /// </summary>
        private class Plugin : IPlugin
        {
            private readonly AuditTrail _owner;
            private Appender _myAppender;
            private IAppenderAttachable _appenderAttachable;

            public string Name { get { return "AuditTrail"; } }

            public Plugin(AuditTrail owner)
            {
                _owner = owner;
            }

            /// <summary>
            /// Called by log4net when the plugin is added to the repository's plugin map. Throws if
            /// no appender is named AuditTrail or if that appender cannot hold child appenders.
            /// </summary>
            public void Attach(ILoggerRepository repository)
            {
                IAppender auditTrailAppender = repository.GetAppenders().FirstOrDefault(appender => appender.Name == "AuditTrail");
                if (auditTrailAppender == null)
                    throw new Exception("Could not find appender named 'AuditTrail'");

                _appenderAttachable = auditTrailAppender as IAppenderAttachable;
                if (_appenderAttachable == null)
                    throw new Exception("'AuditTrail' appender does not implement " + typeof(IAppenderAttachable).FullName);

                _myAppender = new Appender(_owner);
                _appenderAttachable.AddAppender(_myAppender);
            }

            /// <summary>
            /// Returns at once when nothing is attached, so a second call does nothing.
            /// </summary>
            public void Shutdown()
            {
                if (_myAppender == null) return;
                _appenderAttachable.RemoveAppender(_myAppender);
                _myAppender = null;
                _appenderAttachable = null;
                _owner._plugin = null;
            }

            /// <summary>
            /// Passes each event or batch straight to the owning control, on whatever thread did
            /// the logging.
            /// </summary>
            private class Appender : AppenderSkeleton
            {
                private readonly AuditTrail _owner;

                public Appender(AuditTrail owner)
                {
                    _owner = owner;
                }
                
                protected override void Append(LoggingEvent[] loggingEvents)
                {
                    _owner.Append(loggingEvents);
                }

                protected override void Append(LoggingEvent loggingEvent)
                {
                    _owner.Append(loggingEvent);
                }
            }
        }

        private enum LoggingEventsType
        {
            None,
            Single,
            Multiple,
        }

        /// <summary>
        /// Carries either one event or a batch as one queue item. A Count of 1 means read Single
        /// and any other count means read Multiple; an empty array gives Count 0, which
        /// ProcessQueue skips.
        /// </summary>
        private struct LoggingEvents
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
                if (Count == 1) {
                    Single = multiple[0];
                    Multiple = null;
                } else {
                    Single = null;
                    Multiple = multiple;
                }
            }
        }

        private class AuditTrailMessage
        {
            private DateTime _timestamp;
            private string _formattedTimestamp;
            private readonly Level _level;
            private readonly Color _levelForeColor;
            private readonly Color _levelBackColor;
            private readonly string _levelText;
            private readonly string _message;
            private readonly Color _messageBackColor;

            public AuditTrailMessage(DateTime timestamp, Level level, string message, Side side)
            {
                _timestamp = timestamp;
                _level = level;
                _levelText = level.ToString();
                _message = message;
                // Buy and Sell tint the message cell; any other side leaves Color.Empty, which
                // CellFormatting treats as keeping the grid default.
                switch (side) {
                    case Side.Buy: _messageBackColor = Color.FromArgb(0xFF, 0xBB, 0xBB); break;
                    case Side.Sell: _messageBackColor = Color.PaleTurquoise; break;
                    default: _messageBackColor = Color.Empty; break;
                }

                // Only Warn, Error and Fatal get level colors; for other levels both fields stay
                // Color.Empty and the cell keeps its normal style.
                if (level == Level.Warn) {
                    _levelBackColor = Color.Yellow;
                    _levelForeColor = Color.Black;
                } else if (level == Level.Error || level == Level.Fatal) {
                    _levelBackColor = Color.Red;
                    _levelForeColor = Color.White;
                }
            }

            public DateTime Timestamp
            {
                get { return _timestamp; }
            }

            /// <summary>
            /// Formatted on first use and cached, because virtual mode asks for values again on
            /// every repaint; the pattern gives year/month/day, 24-hour time and milliseconds.
            /// </summary>
            public string FormattedTimestamp
            {
                get
                {
                    if (_formattedTimestamp == null)
                    {
                        _formattedTimestamp = _timestamp.ToString("yyyy/MM/dd HH:mm:ss.fff");
                    }
                    return _formattedTimestamp;
                }
            }

            public Level Level
            {
                get { return _level; }
            }

            public Color LevelBackColor
            {
                get { return _levelBackColor; }
            }

            public Color LevelForeColor
            {
                get { return _levelForeColor; }
            }

            public string LevelText
            {
                get { return _levelText; }
            }

            public string Message
            {
                get { return _message; }
            }

            public Color MessageBackColor
            {
                get { return _messageBackColor; }
            }
        }

        public AuditTrail()
        {
            InitializeComponent();
            DoubleBuffered = true;
        }

        /// <summary>
        /// Append skips posting while there is no handle, so events logged before this point wait
        /// in the queue and are drained here.
        /// </summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            ProcessQueue();
        }
        
        /// <summary>
        /// The queue is filled from logging threads and emptied by ProcessQueue; _messages is the
        /// grid's store, indexed by row index.
        /// </summary>
        private readonly ConcurrentQueue<LoggingEvents> _loggingEventses = new ConcurrentQueue<LoggingEvents>();
        private readonly List<AuditTrailMessage> _messages = new List<AuditTrailMessage>();
        /// <summary>
        /// Set when ProcessQueue has been posted and cleared when it starts, so a burst of appends
        /// leads to one post rather than one per event.
        /// </summary>
        private bool _processQueueOperationPending;

        /// <summary>
        /// Does nothing in the designer or when already attached. Adding the plugin to the plugin
        /// map makes log4net call Plugin.Attach.
        /// </summary>
        public void AttachToLogger()
        {
            if (DesignMode) return;
            if (_plugin != null) return;
            _plugin = new Plugin(this);
            LogManager.GetRepository().PluginMap.Add(_plugin);
        }

        private void DetachFromLogger()
        {
            if (_plugin == null) return;
            LogManager.GetRepository().PluginMap.Remove(_plugin);
            _plugin.Shutdown();
        }
        
        private readonly Regex _whitespaceCollapse = new Regex(@"\s+");

        /// <summary>
        /// Builds one line from an exception chain. TargetInvocationException wrappers are skipped,
        /// and each message loses trailing dots and has whitespace runs collapsed to one space.
        /// Inner exceptions follow after a colon. Example: a message "Load failed." whose inner
        /// message is "Disk" and "full" on two lines gives "Load failed: Disk full". An
        /// AggregateException with two inner exceptions gives "msg: { a, b }".
        /// </summary>
        private string FlattenExceptionsImpl(Exception ex)
        {
            if (ex is TargetInvocationException) {
                return FlattenExceptionsImpl(ex.InnerException);
            }
            
            string message = _whitespaceCollapse.Replace(ex.Message.TrimEnd('.'), " ");
            var aggregateException = ex as AggregateException;
            if (aggregateException != null) {
                aggregateException = aggregateException.Flatten();
                if (aggregateException.InnerExceptions.Count == 0) return message;
                if (aggregateException.InnerExceptions.Count == 1) return message + ": " + FlattenExceptionsImpl(ex.InnerException);
                return message + ": { " + String.Join(", ", aggregateException.InnerExceptions.Select(FlattenExceptionsImpl)) + " }";
            }

            if (ex.InnerException == null) return message;
            return message + ": " + FlattenExceptionsImpl(ex.InnerException);
        }

        /// <summary>
        /// Returns an empty suffix when there is no exception, otherwise the flattened chain behind
        /// a colon, ready to append to the rendered message.
        /// </summary>
        private string FlattenExceptions(Exception ex)
        {
            if (ex == null) return "";
            return ": " + FlattenExceptionsImpl(ex);
        }
        
        private void Append(LoggingEvent loggingEvent)
        {
            Append(new LoggingEvents(loggingEvent));
        }

        private void Append(LoggingEvent[] loggingEvents)
        {
            Append(new LoggingEvents(loggingEvents));
        }

        /// <summary>
        /// Enqueues every time, but posts only when no run is pending and a handle exists;
        /// otherwise the pending run or OnHandleCreated picks the item up.
        /// </summary>
        private void Append(LoggingEvents loggingEvents)
        {
            _loggingEventses.Enqueue(loggingEvents);
            if (_processQueueOperationPending) return;
            if (!IsHandleCreated) return;
            _processQueueOperationPending = true;
            ControlHelper.Post(this, ProcessQueue);
        }

        /// <summary>
        /// Format-style log calls carry their arguments in a SystemStringFormat; the side of the
        /// first Order argument sets the row tint, and anything else yields Undefined.
        /// </summary>
        private static Side ExtractSideFromMessageObject(object messageObject)
        {
            var systemStringFormat = messageObject as SystemStringFormat;
            if (systemStringFormat == null) return Side.Undefined;

            foreach (object arg in systemStringFormat.Args) {
                var order = arg as BRINENOR.CALRAREN.Order;
                if (order != null) return order.Side;
            }

            return Side.Undefined;
        }

        /// <summary>
        /// Clears the flag first so that appends arriving during the drain post a new run instead
        /// of being left in the queue.
        /// </summary>
        private void ProcessQueue()
        {
            _processQueueOperationPending = false;
            
            LoggingEvents loggingEvents;
            // Measured before rows are added. The view counts as at the bottom when the first
            // shown row plus the fully shown rows reaches RowCount. Example: first row 10, 5 shown
            // and 15 rows gives true, so after three new rows it scrolls to row 17.
            bool lastRow = (dataGridView.FirstDisplayedScrollingRowIndex + dataGridView.DisplayedRowCount(false)) >= dataGridView.RowCount;
                    
            while (_loggingEventses.TryDequeue(out loggingEvents)) {
                int count = loggingEvents.Count;
                switch (count)
                {
                    case 0: break;
                    case 1: AppendImpl(loggingEvents.Single); break;
                    default: AppendImpl(loggingEvents.Multiple); break;
                }
            }

            dataGridView.RowCount = _messages.Count;
            if (lastRow)
            {
                dataGridView.FirstDisplayedScrollingRowIndex = dataGridView.RowCount - 1;
            }
        }

        /// <summary>
        /// Each event at Warn or above raises LogShow once, so a batch holding several warnings
        /// raises it several times.
        /// </summary>
        private void AppendImpl(LoggingEvent loggingEvent)
        {
            Level level = loggingEvent.Level;
            _messages.Add(new AuditTrailMessage(loggingEvent.TimeStamp, level, loggingEvent.RenderedMessage + FlattenExceptions(loggingEvent.ExceptionObject), ExtractSideFromMessageObject(loggingEvent.MessageObject)));

            if (level >= Level.Warn)
            {
                OnLogShow(EventArgs.Empty);
            }
        }

        private void AppendImpl(LoggingEvent[] loggingEvents)
        {
            foreach (LoggingEvent loggingEvent in loggingEvents)
            {
                AppendImpl(loggingEvent);
            }
        }
        
        private Plugin _plugin;
        public event EventHandler LogShow;

        private void OnLogShow(EventArgs e)
        {
            var logShow = LogShow;
            if (logShow != null) logShow(this, e);
        }

        private void dataGridView1_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            int rowIndex = e.RowIndex;
            if (rowIndex < 0 || rowIndex > _messages.Count) return;
            
            AuditTrailMessage message = _messages[rowIndex];

            if (e.ColumnIndex == dgvcLevel.Index)
            {
                Level level = message.Level;
                Color levelForeColor = message.LevelForeColor;
                if (!levelForeColor.IsEmpty)
                {
                    e.CellStyle.ForeColor = levelForeColor;
                }
                Color levelBackColor = message.LevelBackColor;
                if (!levelBackColor.IsEmpty)
                {
                    e.CellStyle.BackColor = levelBackColor;
                }
            }
            else if (e.ColumnIndex == dgvcMessage.Index)
            {
                Color rowBackColor = message.MessageBackColor;
                if (!rowBackColor.IsEmpty)
                {
                    e.CellStyle.BackColor = rowBackColor;
                }
            }
        }

        /// <summary>
        /// RowCount is reset before the list is emptied so that the grid stops requesting rows that
        /// no longer exist.
        /// </summary>
        public void Clear()
        {
            SynchroneInvokeHelper.PostOrExecute(this, delegate
            {
                dataGridView.RowCount = 0;
                _messages.Clear();
            });
        }

        private void AuditTrail_Load(object sender, EventArgs e)
        {
            if (DesignMode) return;
            if (dataGridView.RowCount > 0)
            { // Kann nur im Load-Event bzw. hiernach funktionieren.
                dataGridView.FirstDisplayedScrollingRowIndex = dataGridView.RowCount - 1;
            }
        }

        /// <summary>
        /// The row index maps directly into _messages, and the column decides which cached text is
        /// returned.
        /// </summary>
        private void dataGridView_CellValueNeeded(object sender, DataGridViewCellValueEventArgs e)
        {
            int rowIndex = e.RowIndex;
            if (rowIndex < 0 || rowIndex > _messages.Count) return;

            AuditTrailMessage message = _messages[e.RowIndex];
            if (e.ColumnIndex == dgvcTimestamp.Index) { e.Value = message.FormattedTimestamp; return; }
            if (e.ColumnIndex == dgvcLevel.Index) { e.Value = message.LevelText; return; }
            if (e.ColumnIndex == dgvcMessage.Index) { e.Value = message.Message; return; }
        }
    }
}
