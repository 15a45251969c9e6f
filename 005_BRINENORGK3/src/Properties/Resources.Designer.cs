namespace BRINENOR.GK3.Properties
{
    /// <summary>
    /// The program's images, read from Properties/Resources.resx.
    /// </summary>
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new global::System.Resources.ResourceManager("BRINENOR.GK3.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static System.Drawing.Bitmap About
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("About", resourceCulture); }
        }

        internal static System.Drawing.Bitmap AdapterSettings
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("AdapterSettings", resourceCulture); }
        }

        internal static System.Drawing.Bitmap AlwaysOnBottom
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("AlwaysOnBottom", resourceCulture); }
        }

        internal static System.Drawing.Bitmap AlwaysOnTop
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("AlwaysOnTop", resourceCulture); }
        }

        internal static System.Drawing.Bitmap DecreaseExponent
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("DecreaseExponent", resourceCulture); }
        }

        internal static System.Drawing.Bitmap IncreaseExponent
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("IncreaseExponent", resourceCulture); }
        }

        internal static System.Drawing.Bitmap FormulaAudit
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("FormulaAudit", resourceCulture); }
        }

        internal static System.Drawing.Bitmap InstrumentSearch
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("InstrumentSearch", resourceCulture); }
        }

        internal static System.Drawing.Bitmap MarketGrid
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("MarketGrid", resourceCulture); }
        }

        internal static System.Drawing.Bitmap MaximizeWindow
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("MaximizeWindow", resourceCulture); }
        }

        internal static System.Drawing.Bitmap MinimizeWindow
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("MinimizeWindow", resourceCulture); }
        }

        internal static System.Drawing.Bitmap OpenWorkspace
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("OpenWorkspace", resourceCulture); }
        }

        internal static System.Drawing.Bitmap OrderBook
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("OrderBook", resourceCulture); }
        }

        internal static System.Drawing.Bitmap PositionManager
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("PositionManager", resourceCulture); }
        }

        internal static System.Drawing.Bitmap SaveWorkspace
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("SaveWorkspace", resourceCulture); }
        }

        internal static System.Drawing.Bitmap SaveWorkspaceAs
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("SaveWorkspaceAs", resourceCulture); }
        }

        internal static System.Drawing.Bitmap SoundManager
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("SoundManager", resourceCulture); }
        }

        internal static System.Drawing.Bitmap StrategyBuilder
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("StrategyBuilder", resourceCulture); }
        }

        internal static System.Drawing.Bitmap StrategyBuilder1
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("StrategyBuilder1", resourceCulture); }
        }

        internal static System.Drawing.Bitmap StrategyMove
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("StrategyMove", resourceCulture); }
        }

        internal static System.Drawing.Bitmap StrategyWindow
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("StrategyWindow", resourceCulture); }
        }

        internal static System.Drawing.Bitmap arrow_double_black
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("arrow_double_black", resourceCulture); }
        }

        internal static System.Drawing.Bitmap arrow_double_black_up
        {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("arrow_double_black_up", resourceCulture); }
        }

        internal static System.Drawing.Icon mainIcon
        {
            get { return (System.Drawing.Icon)ResourceManager.GetObject("mainIcon", resourceCulture); }
        }
    }
}
