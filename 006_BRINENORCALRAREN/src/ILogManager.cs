using System;
using System.Reflection;
using System.Security;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Allows loggers to be retrieved by name or by type.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public interface ILogManager
    {
        /// <summary>
        /// Gets a logger with the specified name or creates one if it doesn't exist.
        /// </summary>
        /// <param name="repositoryAssembly">The assembly to load the repository from.</param>
        /// <param name="name">The name of the logger.</param>
        /// <returns>The logger.</returns>
        ILog GetLogger(Assembly repositoryAssembly, string name);

        /// <summary>
        /// Gets a logger with the name of the specified type or creates one if it doesn't exist.
        /// </summary>
        /// <param name="repositoryAssembly">The assembly to load the repository from.</param>
        /// <param name="type">The type.</param>
        /// <returns>The logger.</returns>
        ILog GetLogger(Assembly repositoryAssembly, Type type);

        /// <summary>
        /// Gets a logger with the specified name or creates one if it doesn't exist.
        /// </summary>
        /// <param name="repository">The repository.</param>
        /// <param name="name">The name of the logger.</param>
        /// <returns>The logger.</returns>
        ILog GetLogger(string repository, string name);

        /// <summary>
        /// Gets a logger with the name of the specified type or creates one if it doesn't exist.
        /// </summary>
        /// <param name="repository">The repository.</param>
        /// <param name="type">The type.</param>
        /// <returns>The logger.</returns>
        ILog GetLogger(string repository, Type type);
    }
}
