using System;
using System.Configuration;
using System.Threading;
using System.Windows.Forms;
using log4net.Config;
using BRINENOR.CALRAREN;
using BRINENOR.GK3.Forms;
using BRINENOR.GK3.Strategies;
using BRINENOR.SpreadBandit;
using JALVANEX;
using CoreResources = BRINENOR.CALRAREN.Properties.Resources;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GK3.Tests")]

namespace BRINENOR.GK3
{
    /// <summary>
    /// The start: logs in, starts the core, opens the launcher (MainForm) and shuts everything
    /// down when it closes. Arguments: user name, password, and optionally a workspace file to open.
    /// </summary>
    internal static class Program
    {
        private static readonly ILog _logger = Log.ByType(typeof(Program));
        private static readonly object s_spreadBanditCoreLock = new object();
        private static SpreadBanditCore s_spreadBanditCore;

        public static WindowManager WindowManager { get; private set; }
        public static FormulaManager FormulaManager { get; private set; }
        public static StrategyManager StrategyManager { get; private set; }
        public static SoundManager SoundManager { get; private set; }

        /// <summary>The launcher, through which work is handed to the main UI thread.</summary>
        public static Control MainThread { get; private set; }

        public static UserSession UserSession
        {
            get { return Core.UserSession; }
        }

        public static ThreadSafeObservableCollection<IInstrument>.Consumer Instruments
        {
            get { return Core.InstrumentSet.Instruments; }
        }

        public static ThreadSafeObservableCollection<Order>.Consumer Orders
        {
            get { return Core.OrderSet.Orders; }
        }

        public static bool HasSpreadBanditCore
        {
            get { return s_spreadBanditCore != null; }
        }

        /// <summary>The spread engine, made on first use when create is set.</summary>
        public static SpreadBanditCore GetSpreadBanditCore(bool create)
        {
            lock (s_spreadBanditCoreLock)
            {
                if (s_spreadBanditCore == null && create)
                    s_spreadBanditCore = new SpreadBanditCore(_logger, Log.ByType(typeof(SpreadBanditCore)));
                return s_spreadBanditCore;
            }
        }

        [STAThread]
        public static int Main(string[] args)
        {
            XmlConfigurator.Configure();
            var logManager = new Log4NetLogManager();
            Core.LogManager = logManager;
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.ThreadException += (sender, e) => _logger.Fatal(CoreResources.Unhandled_Exception, e.Exception);
            AppDomain.CurrentDomain.UnhandledException += (sender, e) => _logger.Fatal(CoreResources.Unhandled_Exception, e.ExceptionObject as Exception);

            if (args.Length < 2)
                return Fail("Usage: BRINENOR.GK3 user password [workspace]");

            var userSession = new UserSession(args[0], args[1],
                Convert.FromBase64String(ConfigurationManager.AppSettings["AccountServicePublicKeyModulus"]));
            string errorReason;
            bool authenticated;
            try
            {
                authenticated = userSession.Authenticate(out errorReason);
            }
            catch (Exception e)
            {
                authenticated = false;
                errorReason = e.Message;
            }
            if (!authenticated)
                return Fail("Login failed: " + errorReason);

            _logger.Info(CoreResources.GK3_Initialization);
            using (Core.Start(userSession, logManager))
            {
                WindowManager = new WindowManager();
                FormulaManager = new FormulaManager();
                StrategyManager = new StrategyManager();
                SoundManager = new SoundManager();
                try
                {
                    var mainForm = new MainForm();
                    if (args.Length > 2) mainForm.Workspace = args[2];
                    MainThread = mainForm;
                    Application.Run(mainForm);
                }
                finally
                {
                    _logger.Info(CoreResources.GK3_Shutdown);
                    StrategyManager.Dispose();
                    lock (s_spreadBanditCoreLock)
                    {
                        if (s_spreadBanditCore != null) s_spreadBanditCore.Dispose();
                        s_spreadBanditCore = null;
                    }
                    // A launched adapter's thread would keep the program from ending.
                    foreach (AdapterInfo adapter in Core.AdapterManager.Adapters.Values)
                        adapter.Dispose();
                    MainThread = null;
                    SoundManager = null;
                    StrategyManager = null;
                    FormulaManager = null;
                    WindowManager = null;
                }
            }
            return 0;
        }

        /// <summary>Reports why the program cannot start; the program then ends.</summary>
        private static int Fail(string message)
        {
            _logger.Error(message);
            MessageBox.Show(message, CoreResources.Gatekeeper, MessageBoxButtons.OK, MessageBoxIcon.Error);
            return 1;
        }
    }
}
