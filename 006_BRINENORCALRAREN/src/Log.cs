/*
 * Hands out logger proxies and keeps them pointed at whichever log manager is current. Each ByType
 * or ByName call creates a LogProxy resolved against the manager of that moment, possibly none,
 * and records it in a set of weak references. Setting Manager walks that set, drops entries whose
 * proxy has been collected, and resolves each live proxy again against the new manager, or to null
 * when the manager is cleared. One mutex serialises proxy creation and manager reassignment.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Reflection;
using System.Security;

namespace BRINENOR.CALRAREN
{
    [SuppressUnmanagedCodeSecurity]
    public static class Log
    {
        /// <summary>
        /// Weak entries let proxies be collected, and dead entries are pruned only when Manager
        /// changes.
        /// </summary>
        private static readonly HashSet<WeakReference<LogProxy>> s_logProxies = new HashSet<WeakReference<LogProxy>>();
        private static ILogManager _manager;
        private static readonly object s_logMutex = new object();

        internal static ILogManager Manager
        {
            get { return _manager; }
            set
            {
                lock (s_logMutex)
                {
                    // Assigning the current manager again leaves all proxies untouched.
                    if (_manager == value)
                        return;

                    _manager = value;

                    // Iterating over a copy lets dead entries be removed from the set inside the
                    // loop.
                    foreach (var weak in s_logProxies.ToList())
                    {
                        var t = weak.Target;
                        if (t == null)
                        {
                            s_logProxies.Remove(weak);
                        }
                        else
                        {
                            var repositoryAssembly = t.RepositoryAssembly;
                            var type = t.Type;

                            ILog log;
                            // Resolution mirrors AddProxy: a repository assembly takes precedence
                            // over a repository name. Each proxy carries only one of type or name,
                            // because each factory method supplies only one of them.
                            if (_manager == null)
                                log = null;
                            else if (repositoryAssembly != null)
                                log = type != null
                                    ? _manager.GetLogger(repositoryAssembly, type)
                                    : _manager.GetLogger(repositoryAssembly, t.Name);
                            else
                            {
                                var repository = t.Repository;
                                log = type != null
                                    ? _manager.GetLogger(repository, type)
                                    : _manager.GetLogger(repository, t.Name);
                            }

                            t.Underlying = log;
                        }
                    }
                }
            }
        }

        public static LogProxy ByType(Type type)
        {
            if (type == null)
                throw new ArgumentNullException("type");
            // The assembly that called ByType is used as the repository.
            return AddProxy(Assembly.GetCallingAssembly(), null, type, null);
        }

        public static LogProxy ByName(string name)
        {
            if (name == null)
                throw new ArgumentNullException("name");
            return AddProxy(Assembly.GetCallingAssembly(), null, null, name);
        }

        public static LogProxy ByType(Assembly repositoryAssembly, Type type)
        {
            if (type == null)
                throw new ArgumentNullException("type");
            return AddProxy(repositoryAssembly, null, type, null);
        }

        public static LogProxy ByName(Assembly repositoryAssembly, string name)
        {
            if (name == null)
                throw new ArgumentNullException("name");
            return AddProxy(repositoryAssembly, null, null, name);
        }

        public static LogProxy ByType(string repository, Type type)
        {
            if (type == null)
                throw new ArgumentNullException("type");
            return AddProxy(null, repository, type, null);
        }

        public static LogProxy ByName(string repository, string name)
        {
            if (name == null)
                throw new ArgumentNullException("name");
            return AddProxy(null, repository, null, name);
        }

        private static LogProxy AddProxy(Assembly repositoryAssembly, string repository, Type type, string name)
        {
            lock (s_logMutex)
            {
                // Because this runs under the lock, a concurrent Manager change either finishes
                // before the manager is read here or later finds this proxy in the set.
                var manager = _manager;
                ILog underlying;
                // With no manager yet, the proxy starts with no underlying logger and is given one
                // when Manager is set.
                if (manager == null)
                    underlying = null;
                else if (repositoryAssembly != null)
                {
                    if (name != null)
                        underlying = manager.GetLogger(repositoryAssembly, name);
                    else
                        underlying = manager.GetLogger(repositoryAssembly, type);
                }
                else if (name != null)
                    underlying = manager.GetLogger(repository, name);
                else
                    underlying = manager.GetLogger(repository, type);
                var logProxy = new LogProxy(repositoryAssembly, repository, type, name, underlying);

                s_logProxies.Add(new WeakReference<LogProxy>(logProxy));

                return logProxy;
            }
        }
    }
}
