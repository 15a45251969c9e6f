using System.Reflection;

namespace BRINENOR.FormulaMasterUtil
{
    /// <summary>
    /// A simple .Net method wrapper
    /// </summary>
    public struct Function : IFunction
    {
        /// <summary>
        /// Being a struct, a Function is copied on assignment and boxing, so setting Context or
        /// Method on one copy leaves the others unchanged.
        /// </summary>
        object context;
        /// <summary>
        /// Both fields stay null until set; nothing here checks that Method belongs to the type of
        /// Context.
        /// </summary>
        MethodInfo method;

        #region Implementation of IFunction

        /// <summary>
        /// Gets or sets the object that the method belongs to.
        /// </summary>
        /// <value>The context of the method.</value>
        public object Context
        {
            get { return context; }
            set { context = value; }
        }

        /// <summary>
        /// Gets or sets the method information.
        /// </summary>
        /// <value>The method information.</value>
        public MethodInfo Method
        {
            get { return method; }
            set { method = value; }
        }

        #endregion
    }
}
