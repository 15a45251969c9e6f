/*
 * Adapts log4net to ILogManager. Each overload passes its repository, given as an assembly or a
 * name, and its logger key, given as a name or a type, to log4net.LogManager.GetLogger, then wraps
 * the result in a new Log4NetLog.
 */
using System;
using System.Reflection;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3 {
    /// <summary>
    /// Provides Log4Net based logging.
    /// </summary>
    internal class Log4NetLogManager : ILogManager {
        #region ILogManager Members

        /// <summary>
        /// Each call creates a new wrapper, even when log4net hands back the same underlying logger
        /// for the same repository and name.
        /// </summary>
        public ILog GetLogger(Assembly repositoryAssembly, string name) {
            return new Log4NetLog(log4net.LogManager.GetLogger(repositoryAssembly, name));
        }

        public ILog GetLogger(Assembly repositoryAssembly, Type type) {
            return new Log4NetLog(log4net.LogManager.GetLogger(repositoryAssembly, type));
        }

        public ILog GetLogger(string repository, string name) {
            return new Log4NetLog(log4net.LogManager.GetLogger(repository, name));
        }

        public ILog GetLogger(string repository, Type type) {
            return new Log4NetLog(log4net.LogManager.GetLogger(repository, type));
        }

        #endregion
    }
}
