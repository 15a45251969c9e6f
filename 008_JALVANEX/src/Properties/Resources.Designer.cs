//------------------------------------------------------------------------------
// Strongly typed access to Properties/Resources.resx.
//------------------------------------------------------------------------------

namespace JALVANEX.Properties
{
    using System.Globalization;
    using System.Resources;

    internal class Resources
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("JALVANEX.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static CultureInfo Culture { get; set; }

        internal static string Authentication => ResourceManager.GetString("Authentication", Culture);
        internal static string BadOrNoResponse => ResourceManager.GetString("BadOrNoResponse", Culture);
        internal static string ClockOutOfSync => ResourceManager.GetString("ClockOutOfSync", Culture);
        internal static string FailedToAuthenticate => ResourceManager.GetString("FailedToAuthenticate", Culture);
        internal static string FailedToRetrieve => ResourceManager.GetString("FailedToRetrieve", Culture);
        internal static string MalformedResponse => ResourceManager.GetString("MalformedResponse", Culture);
        internal static string ReadWELVANIXLoginData => ResourceManager.GetString("ReadWELVANIXLoginData", Culture);
        internal static string TimeAheadOf => ResourceManager.GetString("TimeAheadOf", Culture);
        internal static string TimeBehind => ResourceManager.GetString("TimeBehind", Culture);
        internal static string UnexpectedResponse => ResourceManager.GetString("UnexpectedResponse", Culture);
        internal static string WorkspaceDeletion => ResourceManager.GetString("WorkspaceDeletion", Culture);
        internal static string WorkspaceRename => ResourceManager.GetString("WorkspaceRename", Culture);
        internal static string WorkspaceRevisionData => ResourceManager.GetString("WorkspaceRevisionData", Culture);
        internal static string WorkspaceRevisionList => ResourceManager.GetString("WorkspaceRevisionList", Culture);
    }
}
