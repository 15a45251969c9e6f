/*
 * Forwards every logging call to an optional underlying ILog that can be attached, replaced or
 * removed at any time through Underlying. Each method copies the current logger reference into a
 * local once, does nothing when it is null, and otherwise makes the same call on it inside a using
 * block opened by CheckReentrant. The repository assembly, repository name, type and logger name
 * are fixed at construction and only reported back. The level checks (IsDebugEnabled and the rest)
 * report false while no logger is attached, so callers that test a level before building a message
 * skip that work entirely.
 */
using System;
using System.Reflection;

namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// Simple proxy that forwards log calls to an underlying logger, if one is set.
	/// </summary>
	public class LogProxy : ILog
	{
		/// <summary>
		/// Identity values passed in at construction; nothing in this class changes them after the
		/// constructor runs.
		/// </summary>
		Assembly _repositoryAssembly;
		string _repository;
		Type _type;
		string _name;
		/// <summary>
		/// Current target of all forwarded calls; null means every log call is silently dropped. It
		/// is the only field reassigned after construction, through the Underlying setter.
		/// </summary>
		ILog _underlying;

		/// <summary>
		/// Internal, so instances are only created from within this assembly; any argument may be
		/// null because none is checked, and a null underlying simply starts the proxy in its
		/// silent state.
		/// </summary>
		internal LogProxy(Assembly repositoryAssembly, string repository, Type type, string name, ILog underlying)
		{
			_repositoryAssembly = repositoryAssembly;
			_repository = repository;
			_type = type;
			_name = name;
			_underlying = underlying;
		}

		/// <summary>
		/// Every logging method below follows this same shape; only the forwarded call and its
		/// arguments differ.
		/// </summary>
		public void Debug(object message)
		{
			// Read the field once so the null check and the call both use the same reference; if
			// another thread sets Underlying to null between them, this call still reaches the
			// logger it checked.
			ILog underlying = _underlying;

			// With no logger attached, the message object is never touched, so its ToString is not
			// called.
			if (underlying != null)
			{
                // A using statement accepts a null resource and then calls no Dispose at the end,
                // so with CheckReentrant returning null this block adds nothing around the
                // forwarded call.
                using (CheckReentrant())
                {
                    underlying.Debug(message);
                }
			}
		}

		/// <summary>
		/// The exception is passed through unchanged alongside the message; the proxy neither
		/// inspects nor logs it itself.
		/// </summary>
		public void Debug(object message, Exception exception)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Debug(message, exception);
                }
			}
		}

		/// <summary>
		/// Formatting is left entirely to the underlying logger; the format string and arguments
		/// reach it exactly as given, and none of them are evaluated while no logger is attached.
		/// </summary>
		public void DebugFormat(string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.DebugFormat(format, args);
                }
			}
		}

		/// <summary>
		/// The one, two and three argument overloads call the matching overload on the underlying
		/// logger, so no params array is built at this level for them.
		/// </summary>
		public void DebugFormat(string format, object arg0)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.DebugFormat(format, arg0);
                }
			}
		}

		public void DebugFormat(string format, object arg0, object arg1)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.DebugFormat(format, arg0, arg1);
                }
			}
		}
		public void DebugFormat(string format, object arg0, object arg1, object arg2)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.DebugFormat(format, arg0, arg1, arg2);
                }
			}
		}

		/// <summary>
		/// The format provider is forwarded as given, so culture-specific formatting follows
		/// whatever the caller supplied, including null.
		/// </summary>
		public void DebugFormat(IFormatProvider provider, string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.DebugFormat(provider, format, args);
                }
			}
		}

		/// <summary>
		/// Info level: same forwarding pattern as Debug, including the silent drop when no logger
		/// is set.
		/// </summary>
		public void Info(object message)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Info(message);
                }
			}
		}

		public void Info(object message, Exception exception)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Info(message, exception);
                }
			}
		}

		public void InfoFormat(string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.InfoFormat(format, args);
                }
			}
		}

		public void InfoFormat(string format, object arg0)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.InfoFormat(format, arg0);
                }
			}
		}

		public void InfoFormat(string format, object arg0, object arg1)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.InfoFormat(format, arg0, arg1);
                }
			}
		}

		public void InfoFormat(string format, object arg0, object arg1, object arg2)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.InfoFormat(format, arg0, arg1, arg2);
                }
			}
		}

		public void InfoFormat(IFormatProvider provider, string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.InfoFormat(provider, format, args);
                }
			}
		}

		/// <summary>
		/// Warn level: same forwarding pattern; the local copy of the logger keeps the check and
		/// the call consistent.
		/// </summary>
		public void Warn(object message)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Warn(message);
                }
			}
		}

		public void Warn(object message, Exception exception)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Warn(message, exception);
                }
			}
		}

		public void WarnFormat(string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.WarnFormat(format, args);
                }
			}
		}

		public void WarnFormat(string format, object arg0)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.WarnFormat(format, arg0);
                }
			}
		}

		public void WarnFormat(string format, object arg0, object arg1)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.WarnFormat(format, arg0, arg1);
                }
			}
		}

		public void WarnFormat(string format, object arg0, object arg1, object arg2)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.WarnFormat(format, arg0, arg1, arg2);
                }
			}
		}

		public void WarnFormat(IFormatProvider provider, string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.WarnFormat(provider, format, args);
                }
			}
		}

		/// <summary>
		/// Error level: same forwarding pattern; a null logger means even errors produce no output
		/// and no exception.
		/// </summary>
		public void Error(object message)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Error(message);
                }
			}
		}

		public void Error(object message, Exception exception)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Error(message, exception);
                }
			}
		}

		public void ErrorFormat(string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.ErrorFormat(format, args);
                }
			}
		}

		public void ErrorFormat(string format, object arg0)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.ErrorFormat(format, arg0);
                }
			}
		}

		public void ErrorFormat(string format, object arg0, object arg1)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.ErrorFormat(format, arg0, arg1);
                }
			}
		}

		public void ErrorFormat(string format, object arg0, object arg1, object arg2)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.ErrorFormat(format, arg0, arg1, arg2);
                }
			}
		}

		public void ErrorFormat(IFormatProvider provider, string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.ErrorFormat(provider, format, args);
                }
			}
		}

		/// <summary>
		/// Fatal level: same forwarding pattern as the other levels, with nothing added for
		/// severity.
		/// </summary>
		public void Fatal(object message)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Fatal(message);
                }
			}
		}

		public void Fatal(object message, Exception exception)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.Fatal(message, exception);
                }
			}
		}

		public void FatalFormat(string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.FatalFormat(format, args);
                }
			}
		}

		public void FatalFormat(string format, object arg0)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.FatalFormat(format, arg0);
                }
			}
		}

		public void FatalFormat(string format, object arg0, object arg1)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.FatalFormat(format, arg0, arg1);
                }
			}
		}

		public void FatalFormat(string format, object arg0, object arg1, object arg2)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.FatalFormat(format, arg0, arg1, arg2);
                }
			}
		}

		public void FatalFormat(IFormatProvider provider, string format, params object[] args)
		{
			ILog underlying = _underlying;

			if (underlying != null)
			{
                using (CheckReentrant())
                {
                    underlying.FatalFormat(provider, format, args);
                }
			}
		}

		/// <summary>
		/// Reports the underlying logger's own setting when one is attached and false otherwise, so
		/// a detached proxy tells callers that Debug output is off.
		/// </summary>
		public bool IsDebugEnabled
		{
			get
			{
				ILog underlying = _underlying;

				if (underlying != null)
				{
                    using (CheckReentrant())
                    {
						// Returning from inside the using block is fine; the block would still end
						// normally, and with a null resource there is nothing to dispose.
						return underlying.IsDebugEnabled;
					}
				}
				else
					return false;
			}
		}

		/// <summary>
		/// Same rule as IsDebugEnabled: false while detached, otherwise the underlying logger's
		/// answer.
		/// </summary>
		public bool IsInfoEnabled
		{
			get
			{
				ILog underlying = _underlying;

				if (underlying != null)
				{
                    using (CheckReentrant())
                    {
						return underlying.IsInfoEnabled;
					}
				}
				else
					return false;
			}
		}

		public bool IsWarnEnabled
		{
			get
			{
				ILog underlying = _underlying;

				if (underlying != null)
				{
                    using (CheckReentrant())
                    {
						return underlying.IsWarnEnabled;
					}
				}
				else

					return false;
			}
		}

		/// <summary>
		/// Same rule for the Error level; note that a detached proxy reports even Error as
		/// disabled.
		/// </summary>
		public bool IsErrorEnabled
		{
			get
			{
				ILog underlying = _underlying;

				if (underlying != null)
				{
                    using (CheckReentrant())
                    {
						return underlying.IsErrorEnabled;
					}
				}
				else
					return false;
			}
		}

		public bool IsFatalEnabled
		{
			get
			{
				ILog underlying = _underlying;

				if (underlying != null)
				{
                    using (CheckReentrant())
                    {
						return underlying.IsFatalEnabled;
					}
				}
				else
					return false;
			}
		}

		/// <summary>
		/// Returns the value given to the constructor, whether or not a logger is attached.
		/// </summary>
		public Assembly RepositoryAssembly
		{
			get { return _repositoryAssembly; }
		}

		public string Repository
		{
			get { return _repository; }
		}

		public Type Type
		{
			get { return _type; }
		}

		/// <summary>
		/// Logger name fixed at construction; replacing Underlying does not change it, even if the
		/// new logger has a different name.
		/// </summary>
		public string Name
		{
			get { return _name; }
		}

		/// <summary>
		/// Swapping the logger here redirects all later calls immediately; calls already past their
		/// local copy finish against the previous logger.
		/// </summary>
		public ILog Underlying
		{
			set { _underlying = value; }
			get { return _underlying; }
		}

		/// <summary>
		/// Returns the disposable that each forwarded call wraps itself in; whatever it returns is
		/// disposed when the forwarded call finishes.
		/// </summary>
		IDisposable CheckReentrant()
		{
			// Returning null makes each using block around the forwarded calls a plain
			// pass-through.
			return null;
		}
	}
}
