/*
 * Runs code inside another AppDomain. CreateInstanceAndUnwrap<T> builds a T in the target domain
 * from its assembly and type names. Execute builds the private ExecuteMarshal there and calls Run
 * through the returned proxy, so the delegate's DynamicInvoke happens in that domain.
 */
using System;

namespace BRINENOR
{
    public static class AppDomainHelper
    {
        private class ExecuteMarshal
            : MarshalByRefObject
        {
            public object Run(Delegate @delegate, params object[] args)
            {
                return @delegate.DynamicInvoke(args);
            }
        }

        public static T CreateInstanceAndUnwrap<T>(this AppDomain @this)
        {
            if (@this == null)
                throw new NullReferenceException();

            return (T)@this.CreateInstanceAndUnwrap(typeof(T).Assembly.FullName, typeof(T).FullName);
        }

        public static object Execute(this AppDomain @this, Delegate @delegate, params object[] args)
        {
            if (@this == null)
                throw new NullReferenceException();

            return @this.CreateInstanceAndUnwrap<ExecuteMarshal>().Run(@delegate, args);
        }
    }
}
