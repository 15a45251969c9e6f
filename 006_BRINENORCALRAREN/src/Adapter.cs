/*
 * Describes adapter plug-ins and gives them a common base for instruments. An assembly-level
 * attribute records an adapter's name, its launcher type, two description formats, an optional
 * offline config type and a service value. Its constructor rejects null arguments and launcher
 * types without the required interface or parameterless constructor. LaunchAdapter instantiates
 * the launcher and hands it the AdapterInfo and offline config. The generic base keeps one
 * adapter-specific instrument per identifier, created when an instrument is opened.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Security;
using System.Security.Permissions;
using JALVANEX;

namespace BRINENOR.CALRAREN
{
    [AttributeUsage(AttributeTargets.Assembly)]
    [SuppressUnmanagedCodeSecurity]
    public sealed class AdapterAttribute : Attribute
    {
        public string
            Name { get; private set; }

        public Type
            OfflineConfigType { get; private set; }

        public Type
            AdapterLauncherType { get; private set; }


        public string
            ShortInstrumentDescriptionFormat { get; private set; }

        public string
            LongInstrumentDescriptionFormat { get; private set; }

        public UserSession.Service
            Service { get; private set; }

        public AdapterAttribute (string name, Type adapterLauncherType, string shortInstrumentDescriptionFormat, string longInstrumentDescriptionFormat, Type offlineConfigType = null, UserSession.Service service = 0)
        {
            if (name == null)
                throw new ArgumentNullException ("name");

            if (adapterLauncherType == null)
                throw new ArgumentNullException ("adapterLauncherType");

            if (shortInstrumentDescriptionFormat == null)
                throw new ArgumentNullException ("shortInstrumentDescriptionFormat");

            if (longInstrumentDescriptionFormat == null)
                throw new ArgumentNullException ("longInstrumentDescriptionFormat");

            Name = name;
            OfflineConfigType = offlineConfigType;
            AdapterLauncherType = adapterLauncherType;
            ShortInstrumentDescriptionFormat = shortInstrumentDescriptionFormat;
            LongInstrumentDescriptionFormat = longInstrumentDescriptionFormat;
            Service = service;

            // A reflection-only type never equals its normally loaded counterpart, so the
            // interface is looked up in the same context as the launcher; otherwise the Contains
            // check below would fail for a launcher loaded reflection-only.
            Type adapterLauncherInterfaceType = typeof (IAdapterLauncher);
            if (TypeHelper.IsReflectionOnly (AdapterLauncherType))
                adapterLauncherInterfaceType = TypeHelper.AsReflectionOnly (adapterLauncherInterfaceType);

            if (!AdapterLauncherType.GetInterfaces().Contains (adapterLauncherInterfaceType))
                throw new ArgumentException ("adapterLauncherType must implement '" + typeof (IAdapterLauncher).FullName + "'", "adapterLauncherType");

            // The launcher is created through its parameterless constructor.
            if (!AdapterLauncherType.GetConstructors (BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).Any (x => !x.GetParameters().Any()))
                throw new ArgumentException ("adapterLauncherType must have a default constructor", "adapterLauncherType");
        }

        public IAdapter LaunchAdapter (AdapterInfo adapterInfo, object offlineConfig)
        {
            // The cast to IAdapterLauncher is expected to hold because the constructor checked
            // both the interface and the parameterless constructor.
            return ((IAdapterLauncher) TypeHelper.Instantiate (AdapterLauncherType)).Launch (adapterInfo, offlineConfig);
        }
    }

    [SuppressUnmanagedCodeSecurity]
    public abstract class AdapterBase<TAdapterInstrument> : AdapterBase where TAdapterInstrument : AdapterInstrumentBase<TAdapterInstrument>
    {
        /// <summary>
        /// Filled only by the action posted from BeginOpenInstrument, keyed by the instrument's
        /// identifier.
        /// </summary>
        public Dictionary<InstrumentIdentifier, TAdapterInstrument> Instruments = new Dictionary<InstrumentIdentifier, TAdapterInstrument>();

        protected AdapterBase (AdapterInfo adapterInfo) : base (adapterInfo)
        { }

        public override void BeginOpenInstrument (IInstrumentAdapter instrument)
        {
            // The sponsor handle keeps the remote instrument reference alive until the deferred
            // action has used it, and is disposed there.
            var instrumentRef = SponsoredRefHelper.Sponsor (instrument);

            this.PostOrExecute (() =>
                                    {
                                        // If the identifier is already present, the existing
                                        // adapter instrument is kept and CreateAdapterInstrument
                                        // is not called again.
                                        Instruments.GetOrAdd (instrument.Identifier, _ => CreateAdapterInstrument (instrument));
                                        instrumentRef.Dispose();
                                    });
        }

        protected abstract TAdapterInstrument
            CreateAdapterInstrument (IInstrumentAdapter instrument);
        public abstract void
            ForgetOrder (Order order);
    }
}
