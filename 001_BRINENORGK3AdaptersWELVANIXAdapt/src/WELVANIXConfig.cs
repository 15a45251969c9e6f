/*
 * Declares the adapter's settings as properties with private setters, each tagged with a
 * ConfigField attribute that gives a position index from 0 to 6 and a display name. All settings
 * except the user ID also carry a default value.
 */
using System;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    /// <summary>
    /// WELVANIXAdapter's configuration
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class WELVANIXConfig
    {
        [ConfigField(0, DisplayName = "Server Type", DefaultValue = ServerType.Simulator)]
        public ServerType ServerType { get; private set; }

        [ConfigField(1, DisplayName = "Application ID", DefaultValue = "YOUR_APPLICATION_ID")]
        public string ApplicationID { get; private set; }

        [ConfigField(2, DisplayName = "License ID", DefaultValue = "YOUR_LICENSE_ID")]
        public string LicenseID { get; private set; }

        [ConfigField(3, DisplayName = "Firm", DefaultValue = "WELVANIXDev")]
        public string Firm { get; private set; }

        /// <summary>
        /// The user ID is the only field declared without a DefaultValue.
        /// </summary>
        [ConfigField(4, DisplayName = "User ID")]
        public string UserID { get; private set; }

        [ConfigField(5, DisplayName = "Password", DefaultValue = "YOUR_PASSWORD")]
        public string Password { get; private set; }

        /// <summary>
        /// This field defaults to the Balanced member of PriceUpdateFrequency.
        /// </summary>
        [ConfigField(6, DisplayName = "Price Update Frequency", DefaultValue = PriceUpdateFrequency.Balanced)]
        public PriceUpdateFrequency PriceUpdateFrequency { get; private set; }
    }
}
