using System;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3 {
    /// <summary>
    /// The core's logger interface over a log4net logger (made by Log4NetLogManager).
    /// </summary>
    internal class Log4NetLog : ILog {
        private readonly log4net.ILog _log;

        public Log4NetLog(log4net.ILog log) {
            _log = log;
        }

        public void Debug(object message) { _log.Debug(message); }
        public void Debug(object message, Exception exception) { _log.Debug(message, exception); }
        public void DebugFormat(string format, params object[] args) { _log.DebugFormat(format, args); }
        public void DebugFormat(string format, object arg0) { _log.DebugFormat(format, arg0); }
        public void DebugFormat(string format, object arg0, object arg1) { _log.DebugFormat(format, arg0, arg1); }
        public void DebugFormat(string format, object arg0, object arg1, object arg2) { _log.DebugFormat(format, arg0, arg1, arg2); }
        public void DebugFormat(IFormatProvider provider, string format, params object[] args) { _log.DebugFormat(provider, format, args); }
        public bool IsDebugEnabled { get { return _log.IsDebugEnabled; } }

        public void Info(object message) { _log.Info(message); }
        public void Info(object message, Exception exception) { _log.Info(message, exception); }
        public void InfoFormat(string format, params object[] args) { _log.InfoFormat(format, args); }
        public void InfoFormat(string format, object arg0) { _log.InfoFormat(format, arg0); }
        public void InfoFormat(string format, object arg0, object arg1) { _log.InfoFormat(format, arg0, arg1); }
        public void InfoFormat(string format, object arg0, object arg1, object arg2) { _log.InfoFormat(format, arg0, arg1, arg2); }
        public void InfoFormat(IFormatProvider provider, string format, params object[] args) { _log.InfoFormat(provider, format, args); }
        public bool IsInfoEnabled { get { return _log.IsInfoEnabled; } }

        public void Warn(object message) { _log.Warn(message); }
        public void Warn(object message, Exception exception) { _log.Warn(message, exception); }
        public void WarnFormat(string format, params object[] args) { _log.WarnFormat(format, args); }
        public void WarnFormat(string format, object arg0) { _log.WarnFormat(format, arg0); }
        public void WarnFormat(string format, object arg0, object arg1) { _log.WarnFormat(format, arg0, arg1); }
        public void WarnFormat(string format, object arg0, object arg1, object arg2) { _log.WarnFormat(format, arg0, arg1, arg2); }
        public void WarnFormat(IFormatProvider provider, string format, params object[] args) { _log.WarnFormat(provider, format, args); }
        public bool IsWarnEnabled { get { return _log.IsWarnEnabled; } }

        public void Error(object message) { _log.Error(message); }
        public void Error(object message, Exception exception) { _log.Error(message, exception); }
        public void ErrorFormat(string format, params object[] args) { _log.ErrorFormat(format, args); }
        public void ErrorFormat(string format, object arg0) { _log.ErrorFormat(format, arg0); }
        public void ErrorFormat(string format, object arg0, object arg1) { _log.ErrorFormat(format, arg0, arg1); }
        public void ErrorFormat(string format, object arg0, object arg1, object arg2) { _log.ErrorFormat(format, arg0, arg1, arg2); }
        public void ErrorFormat(IFormatProvider provider, string format, params object[] args) { _log.ErrorFormat(provider, format, args); }
        public bool IsErrorEnabled { get { return _log.IsErrorEnabled; } }

        public void Fatal(object message) { _log.Fatal(message); }
        public void Fatal(object message, Exception exception) { _log.Fatal(message, exception); }
        public void FatalFormat(string format, params object[] args) { _log.FatalFormat(format, args); }
        public void FatalFormat(string format, object arg0) { _log.FatalFormat(format, arg0); }
        public void FatalFormat(string format, object arg0, object arg1) { _log.FatalFormat(format, arg0, arg1); }
        public void FatalFormat(string format, object arg0, object arg1, object arg2) { _log.FatalFormat(format, arg0, arg1, arg2); }
        public void FatalFormat(IFormatProvider provider, string format, params object[] args) { _log.FatalFormat(provider, format, args); }
        public bool IsFatalEnabled { get { return _log.IsFatalEnabled; } }
    }
}
