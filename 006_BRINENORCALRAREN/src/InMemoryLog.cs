/*
 * Collects log lines in memory: every ILog call, whatever its level or overload, is turned into
 * one string and passed to DoLogLine, which prefixes a round-trip local timestamp and a bracketed
 * level tag and ends it with a newline, before it is encoded and appended to a MemoryStream. A
 * single lock guards the stream, so writers and the CopyTo, Reset and Contents readers see whole
 * lines. Every level check reports enabled, so nothing is filtered.
 */
using System.IO;
using System.Text;

namespace BRINENOR.CALRAREN
{
    public class InMemoryLog : ILog, System.IDisposable
    {
        /// <summary>
        /// Guards every read, write and truncation of _logStore.
        /// </summary>
        private readonly object _logMutex = new object();

        private MemoryStream _logStore;
        /// <summary>
        /// Fixed at construction and used both to encode written lines and to decode Contents, so
        /// the two agree.
        /// </summary>
        private Encoding _encoding;

        public InMemoryLog(Encoding encoding)
        {
            // A null encoding is rejected up front, since every write and every Contents call
            // depends on it.
            if (encoding == null)
            {
                throw new System.ArgumentNullException("encoding");
            }
            _logStore = new MemoryStream();
            _encoding = encoding;
        }

        public void CopyTo(Stream destination)
        {
            // int.MaxValue as the cap means the whole log is copied, since the stream length can't
            // be larger.
            CopyTo(destination, int.MaxValue);
        }

        public void CopyTo(Stream destination, int bufferSize)
        {
            lock (_logMutex)
            {
                // GetBuffer exposes the backing array, which can be longer than the data, so the
                // count is the smaller of the cap and Length; with 100 bytes logged and a cap of
                // 40, the first 40 bytes are written in one call, not in chunks.
                destination.Write(_logStore.GetBuffer(), 0, System.Math.Min(bufferSize, (int)_logStore.Length));
            }
        }

        public void Reset()
        {
            lock (_logMutex)
            {
                // Truncating to zero also moves the position back to the start, so the next line
                // is written from offset zero and the buffer is reused.
                _logStore.SetLength(0);
            }
        }

        public string Contents
        {
            get
            {
                string result;
                lock (_logMutex)
                {
                    // Decodes only bytes up to Length, under the lock so a concurrent write can't
                    // change the length midway.
                    result = _encoding.GetString(_logStore.GetBuffer(), 0, (int)_logStore.Length);
                }
                return result;
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            // The null check makes a second Dispose a no-op.
            if (_logStore != null)
            {
                _logStore.Dispose();
                _logStore = null;
            }
        }

        #endregion

        #region ILog Members

        public void Debug(object message)
        {
            // ToString is called on message directly, so a null message throws
            // NullReferenceException; the exception overloads instead pass it to string.Format,
            // where null becomes empty text.
            DoDebug(message.ToString());
        }

        public void Debug(object message, System.Exception exception)
        {
            // The exception is rendered with its ToString, so the entry includes its type, message
            // and stack trace after a newline inside the same entry.
            DoDebug(string.Format("{0}\nException: {1}", message, exception));
        }

        /// <summary>
        /// Errors from string.Format, such as a placeholder with no matching argument, propagate to
        /// the caller and nothing is logged.
        /// </summary>
        public void DebugFormat(string format, params object[] args)
        {
            DoDebug(string.Format(format, args));
        }

        public void DebugFormat(string format, object arg0)
        {
            DoDebug(string.Format(format, arg0));
        }

        public void DebugFormat(string format, object arg0, object arg1)
        {
            DoDebug(string.Format(format, arg0, arg1));
        }

        public void DebugFormat(string format, object arg0, object arg1, object arg2)
        {
            DoDebug(string.Format(format, arg0, arg1, arg2));
        }

        public void DebugFormat(System.IFormatProvider provider, string format, params object[] args)
        {
            DoDebug(string.Format(provider, format, args));
        }


        public void Info(object message)
        {
            DoInfo(message.ToString());
        }

        public void Info(object message, System.Exception exception)
        {
            DoInfo(string.Format("{0}\nException: {1}", message, exception));
        }

        public void InfoFormat(string format, params object[] args)
        {
            DoInfo(string.Format(format, args));
        }

        public void InfoFormat(string format, object arg0)
        {
            DoInfo(string.Format(format, arg0));
        }

        public void InfoFormat(string format, object arg0, object arg1)
        {
            DoInfo(string.Format(format, arg0, arg1));
        }

        public void InfoFormat(string format, object arg0, object arg1, object arg2)
        {
            DoInfo(string.Format(format, arg0, arg1, arg2));
        }

        public void InfoFormat(System.IFormatProvider provider, string format, params object[] args)
        {
            DoInfo(string.Format(provider, format, args));
        }


        public void Warn(object message)
        {
            DoWarn(message.ToString());
        }

        public void Warn(object message, System.Exception exception)
        {
            DoWarn(string.Format("{0}\nException: {1}", message, exception));
        }

        public void WarnFormat(string format, params object[] args)
        {
            DoWarn(string.Format(format, args));
        }

        public void WarnFormat(string format, object arg0)
        {
            DoWarn(string.Format(format, arg0));
        }

        public void WarnFormat(string format, object arg0, object arg1)
        {
            DoWarn(string.Format(format, arg0, arg1));
        }

        public void WarnFormat(string format, object arg0, object arg1, object arg2)
        {
            DoWarn(string.Format(format, arg0, arg1, arg2));
        }

        public void WarnFormat(System.IFormatProvider provider, string format, params object[] args)
        {
            DoWarn(string.Format(provider, format, args));
        }


        public void Error(object message)
        {
            DoError(message.ToString());
        }

        public void Error(object message, System.Exception exception)
        {
            DoError(string.Format("{0}\nException: {1}", message, exception));
        }

        public void ErrorFormat(string format, params object[] args)
        {
            DoError(string.Format(format, args));
        }

        public void ErrorFormat(string format, object arg0)
        {
            DoError(string.Format(format, arg0));
        }

        public void ErrorFormat(string format, object arg0, object arg1)
        {
            DoError(string.Format(format, arg0, arg1));
        }

        public void ErrorFormat(string format, object arg0, object arg1, object arg2)
        {
            DoError(string.Format(format, arg0, arg1, arg2));
        }

        public void ErrorFormat(System.IFormatProvider provider, string format, params object[] args)
        {
            DoError(string.Format(provider, format, args));
        }


        public void Fatal(object message)
        {
            DoFatal(message.ToString());
        }

        public void Fatal(object message, System.Exception exception)
        {
            DoFatal(string.Format("{0}\nException: {1}", message, exception));
        }

        public void FatalFormat(string format, params object[] args)
        {
            DoFatal(string.Format(format, args));
        }

        public void FatalFormat(string format, object arg0)
        {
            DoFatal(string.Format(format, arg0));
        }

        public void FatalFormat(string format, object arg0, object arg1)
        {
            DoFatal(string.Format(format, arg0, arg1));
        }

        public void FatalFormat(string format, object arg0, object arg1, object arg2)
        {
            DoFatal(string.Format(format, arg0, arg1, arg2));
        }

        public void FatalFormat(System.IFormatProvider provider, string format, params object[] args)
        {
            DoFatal(string.Format(provider, format, args));
        }
        
        public bool IsDebugEnabled
        {
            // Each Is*Enabled property returns true, so callers that guard on them always build
            // and write the message.
            get { return true; }
        }

        public bool IsInfoEnabled
        {
            get { return true; }
        }

        public bool IsWarnEnabled
        {
            get { return true; }
        }

        public bool IsErrorEnabled
        {
            get { return true; }
        }

        public bool IsFatalEnabled
        {
            get { return true; }
        }

        #endregion


        private void DoLogWrite(string line)
        {
            // Encoding runs before the lock is taken, so only the append itself is serialized and
            // concurrent lines never interleave their bytes.
            var lineBytes = _encoding.GetBytes(line);
            lock (_logMutex)
            {
                _logStore.Write(lineBytes, 0, lineBytes.Length);
            }
        }

        private void DoLogLine(string type, string message)
        {
            // The o specifier gives the round-trip ISO 8601 form of local time including its
            // offset, followed by the level in brackets, the message and a newline.
            DoLogWrite(string.Format("{0:o} [{1}] {2}\n", System.DateTime.Now, type, message));
        }

        private void DoDebug(string message)
        {
            DoLogLine("DEBUG", message);
        }

        private void DoInfo(string message)
        {
            DoLogLine("INFO", message);
        }

        private void DoWarn(string message)
        {
            DoLogLine("WARN", message);
        }

        private void DoError(string message)
        {
            DoLogLine("ERROR", message);
        }

        private void DoFatal(string message)
        {
            DoLogLine("FATAL", message);
        }
    }
}
