/*
 * Sets the Remoting lease-manager poll interval and the default lease time. A RemotingException,
 * which the runtime raises once these settings can no longer be changed, is ignored. If the first
 * assignment throws, the lease time is not applied either.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;

namespace BRINENOR
{
    public static class LifetimeServicesHelper
    {
        public static void Configure(TimeSpan leaseManagerPollTime, TimeSpan leaseTime)
        {
            try
            {
                LifetimeServices.LeaseManagerPollTime = leaseManagerPollTime;
                LifetimeServices.LeaseTime = leaseTime;
            }
            catch (RemotingException)
            {
                ;
            }
        }
    }
}
