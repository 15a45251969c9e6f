using System;
using System.Security;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// A log message with a prefix prepended in front of it.
    /// </summary>
    public class PrefixedLogMessage
    {
        /// <summary>
        /// Holds the accumulated prefix text, each part already ending in ": ".
        /// </summary>
        private readonly string _prefixColon;
        private readonly object _message;
        public object Message => _message;

        /// <summary>
        /// When wrapping an existing PrefixedLogMessage, the prefixes are flattened rather than
        /// nested. The outer prefix comes first: "A: " around "B: " + msg gives "A: B: msg".
        /// </summary>
        internal PrefixedLogMessage(string prefixColon, object message)
        {
            var preMessage = message as PrefixedLogMessage;
            if (preMessage != null)
            {
                _prefixColon = prefixColon + preMessage._prefixColon;
                _message = preMessage._message;
            }
            else
            {
                _prefixColon = prefixColon;
                _message = message;
            }
        }

        /// <summary>
        /// Formatting is deferred to ToString, so the string concatenation only happens when the
        /// underlying log actually renders the message.
        /// </summary>
        public override string ToString()
        {
            return _prefixColon + _message;
        }
    }

    /// <summary>
    /// Implements a log wrapper which prepends a prefix to all of the log messages.
    /// It makes sure that there is a one-time allocation of the prefixed log message,
    /// to reduce the number of memory allocations. The only exception is for the
    /// ILogs.XXXFormat() methods, where the messages are passed on to the underlying logger,
    /// so the memory allocations will happen there.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public class PrefixedLog : ILog
    {
        /// <summary>
        /// Underlying log to write to.
        /// </summary>
        private readonly ILog _log;
        /// <summary>
        /// Prefix that will be written before each message, followed by a ": ".
        /// </summary>
        private readonly string _prefixColon;

        /// <summary>
        /// Constructs a prefixed log.
        /// </summary>
        /// <param name="log">The log to wrap around - all the messages will be
        /// piped on to this logger.</param>
        /// <param name="prefix">Prefix to be prepended on all new messages, before
        /// the message preceded by a ": ". This parameter cannot contain the trailing
        /// ": ".</param>
        public PrefixedLog(ILog log, string prefix)
        {
            if (log == null)
            {
                throw new ArgumentNullException("log");
            }
            if (prefix == null)
            {
                throw new ArgumentNullException("prefix");
            }
            // An empty prefix is rejected so every message carries a non-empty label before the ":
            // ".
            if (prefix.Length == 0)
            {
                throw new ArgumentOutOfRangeException("prefix", "prefix may not be empty");
            }
            _log = log;
            // The colon and space are appended once here. The Format methods prepend this to the
            // format string, so any braces in the prefix are parsed as format placeholders.
            _prefixColon = prefix + ": ";
        }

        /// <summary>
        /// Indicates whether logging is enabled for debug messages - software
        /// internals p.o.v.
        /// </summary>
        public bool IsDebugEnabled { get { return _log.IsDebugEnabled; } }
        /// <summary>
        /// Indicates whether logging is enabled for messages that may be interesting
        /// to the end user.
        /// </summary>
        public bool IsInfoEnabled { get { return _log.IsInfoEnabled; } }
        /// <summary>
        /// Indicates whether logging is enabled for error messages that indicate transient
        /// problems.
        /// </summary>
        public bool IsWarnEnabled { get { return _log.IsWarnEnabled; } }
        /// <summary>
        /// Indicates whether logging is enabled for error messages that indicate non-transient
        /// errors.
        /// </summary>
        public bool IsErrorEnabled { get { return _log.IsErrorEnabled; } }
        /// <summary>
        /// Indicates whether logging is enabled for fatal messages - system gonna fail?
        /// </summary>
        public bool IsFatalEnabled { get { return _log.IsFatalEnabled; } }

        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very detailed
        /// transactional information of interest to end users).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        /// <param name="exception">An exception that should be logged with the message.</param>
        public void Debug(object message, Exception exception) { _log.Debug(new PrefixedLogMessage(_prefixColon, message), exception); }
        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very detailed
        /// transactional information of interest to end users).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        public void Debug(object message) { _log.Debug(new PrefixedLogMessage(_prefixColon, message)); }
        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very
        /// detailed transaction information of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="provider">Format provider used to print out arguments.</param>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void DebugFormat(IFormatProvider provider, string format, params object[] args) { _log.DebugFormat(provider, _prefixColon + format, args); }
        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very detailed
        /// transaction information of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        /// <param name="arg2">Third argument to insert inside the formatted message.</param>
        public void DebugFormat(string format, object arg0, object arg1, object arg2) { _log.DebugFormat(_prefixColon + format, arg0, arg1, arg2); }
        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very detailed
        /// transaction information of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        public void DebugFormat(string format, object arg0, object arg1) { _log.DebugFormat(_prefixColon + format, arg0, arg1); }
        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very detailed
        /// transaction information of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        public void DebugFormat(string format, object arg0) { _log.DebugFormat(_prefixColon + format, arg0); }
        /// <summary>
        /// Logs a message with the debug log level (software internals p.o.v. or very detailed
        /// transaction information of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void DebugFormat(string format, params object[] args) { _log.DebugFormat(_prefixColon + format, args); }

        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        /// <param name="exception">An exception that should be logged with the message.</param>
        public void Info(object message, Exception exception) { _log.Info(new PrefixedLogMessage(_prefixColon, message), exception); }
        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        public void Info(object message) { _log.Info(new PrefixedLogMessage(_prefixColon, message)); }
        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="provider">Format provider used to print out arguments.</param>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void InfoFormat(IFormatProvider provider, string format, params object[] args) { _log.InfoFormat(provider, _prefixColon + format, args); }
        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        /// <param name="arg2">Third argument to insert inside the formatted message.</param>
        public void InfoFormat(string format, object arg0, object arg1, object arg2) { _log.InfoFormat(_prefixColon + format, arg0, arg1, arg2); }
        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        public void InfoFormat(string format, object arg0, object arg1) { _log.InfoFormat(_prefixColon + format, arg0, arg1); }
        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        public void InfoFormat(string format, object arg0) { _log.InfoFormat(_prefixColon + format, arg0); }
        /// <summary>
        /// Logs a message with the info log level (messages of interest to end users). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void InfoFormat(string format, params object[] args) { _log.InfoFormat(_prefixColon + format, args); }

        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        /// <param name="exception">An exception that should be logged with the message.</param>
        public void Warn(object message, Exception exception) { _log.Warn(new PrefixedLogMessage(_prefixColon, message), exception); }
        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        public void Warn(object message) { _log.Warn(new PrefixedLogMessage(_prefixColon, message)); }
        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="provider">Format provider used to print out arguments.</param>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void WarnFormat(IFormatProvider provider, string format, params object[] args) { _log.WarnFormat(provider, _prefixColon + format, args); }
        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        /// <param name="arg2">Third argument to insert inside the formatted message.</param>
        public void WarnFormat(string format, object arg0, object arg1, object arg2) { _log.WarnFormat(_prefixColon + format, arg0, arg1, arg2); }
        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        public void WarnFormat(string format, object arg0, object arg1) { _log.WarnFormat(_prefixColon + format, arg0, arg1); }
        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        public void WarnFormat(string format, object arg0) { _log.WarnFormat(_prefixColon + format, arg0); }
        /// <summary>
        /// Logs a message with the warn log level (messages of interest to end users, conditions
        /// pertaining to the end user probably - server not responding but no internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void WarnFormat(string format, params object[] args) { _log.WarnFormat(_prefixColon + format, args); }

        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        /// <param name="exception">An exception that should be logged with the message.</param>
        public void Error(object message, Exception exception) { _log.Error(new PrefixedLogMessage(_prefixColon, message), exception); }
        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        public void Error(object message) { _log.Error(new PrefixedLogMessage(_prefixColon, message)); }
        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="provider">Format provider used to print out arguments.</param>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void ErrorFormat(IFormatProvider provider, string format, params object[] args) { _log.ErrorFormat(provider, _prefixColon + format, args); }
        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        /// <param name="arg2">Third argument to insert inside the formatted message.</param>
        public void ErrorFormat(string format, object arg0, object arg1, object arg2) { _log.ErrorFormat(_prefixColon + format, arg0, arg1, arg2); }
        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        public void ErrorFormat(string format, object arg0, object arg1) { _log.ErrorFormat(_prefixColon + format, arg0, arg1); }
        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        public void ErrorFormat(string format, object arg0) { _log.ErrorFormat(_prefixColon + format, arg0); }
        /// <summary>
        /// Logs a message with the error log level (messages of interest to end users, internal
        /// system malfunction has occured). The message can contain places for arguments
        /// that will be inserted inside with specified formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void ErrorFormat(string format, params object[] args) { _log.ErrorFormat(_prefixColon + format, args); }

        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        /// <param name="exception">An exception that should be logged with the message.</param>
        public void Fatal(object message, Exception exception) { _log.Fatal(new PrefixedLogMessage(_prefixColon, message), exception); }
        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point).
        /// </summary>
        /// <param name="message">The message that should be logged.</param>
        public void Fatal(object message) { _log.Fatal(new PrefixedLogMessage(_prefixColon, message)); }
        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="provider">Format provider used to print out arguments.</param>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void FatalFormat(IFormatProvider provider, string format, params object[] args) { _log.FatalFormat(provider, _prefixColon + format, args); }
        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        /// <param name="arg2">Third argument to insert inside the formatted message.</param>
        public void FatalFormat(string format, object arg0, object arg1, object arg2) { _log.FatalFormat(_prefixColon + format, arg0, arg1, arg2); }
        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        /// <param name="arg1">Second argument to insert inside the formatted message.</param>
        public void FatalFormat(string format, object arg0, object arg1) { _log.FatalFormat(_prefixColon + format, arg0, arg1); }
        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="arg0">First argument to insert inside the formatted message.</param>
        public void FatalFormat(string format, object arg0) { _log.FatalFormat(_prefixColon + format, arg0); }
        /// <summary>
        /// Logs a message with the fatal log level (messages of interest to end users, almost
        /// certain internal system failure is imminent at this point). The message
        /// can contain places for arguments that will be inserted inside with specified
        /// formatting.
        /// </summary>
        /// <param name="format">Message format.</param>
        /// <param name="args">Arguments that should be inserted inside the formatted message.</param>
        public void FatalFormat(string format, params object[] args) { _log.FatalFormat(_prefixColon + format, args); }
    }
}
