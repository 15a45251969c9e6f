using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using BrightIdeasSoftware;
using BRINENOR;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Forms;
using BRINENOR.SpreadBandit;
using JALVANEX;
using Xunit;
using GK3Form = BRINENOR.GK3.Forms.Form;
using Leg = BRINENOR.SpreadBandit.Leg;
using Timer = System.Windows.Forms.Timer;

namespace GK3.Tests
{
    /// <summary>
    /// Workspaces and the launcher's other jobs, through the running program: the program runs in a
    /// process of its own (ScriptHost) against the account stand-in, and a script (WorkspaceScript)
    /// plays the user from a thread of its own, working the program's windows on their thread.
    /// </summary>
    [Collection("Core")]
    public class WorkspaceTests : IDisposable
    {
        private readonly AccountStandIn service = new AccountStandIn();
        private readonly string files = Path.Combine(Path.GetTempPath(), "workspaces-" + Guid.NewGuid().ToString("N"));

        public WorkspaceTests()
        {
            Directory.CreateDirectory(files);
        }

        public void Dispose()
        {
            service.Dispose();
            Directory.Delete(files, true);
        }

        /// <summary>
        /// Runs the program with a script in a process of its own (ScriptHost): under Mono, program
        /// domains that drew windows, piled up in the test process, bring it down at times.
        /// </summary>
        private Dictionary<string, string> Run(string script, params string[] args)
        {
            var seen = (Dictionary<string, string>)ScriptHost.Run(Path.Combine(files, script + ".result"), service.Address, files, script, args);
            string failure;
            if (seen.TryGetValue("!failure", out failure)) throw new Exception(failure);
            return seen;
        }

        private string FileIn(string name)
        {
            return Path.Combine(files, name);
        }

        private static bool IsGzip(string path)
        {
            var bytes = File.ReadAllBytes(path);
            return bytes[0] == 0x1f && bytes[1] == 0x8b;
        }

        [Fact]
        public void WorkspaceSavedToFilesOpensAtStartWithItsWindowsAdaptersFormulasSoundsAndSpreads()
        {
            var saved = Run("SaveToFiles", "trader", "trader-pass");
            Assert.True(IsGzip(FileIn("desk.gkwx")));
            Assert.False(IsGzip(FileIn("desk.xml")));
            Assert.Equal("GK3 - desk.gkwx (" + files + ")", saved["title"]);

            var opened = Run("ObserveOpened", "trader", "trader-pass", FileIn("desk.gkwx"));
            Assert.Equal("{X=40,Y=50,Width=600,Height=300}", opened["order book"]);
            Assert.Equal("mid=(Bid + Ask) / 2 wide=Ask - Bid", opened["formulas"]);
            Assert.Equal(FileIn("fill.wav"), opened["OrderFilled sound"]);
            Assert.Equal("True", opened["XTAPI launched"]);
            Assert.Equal("False", opened["InstrumentDrop"]);
            Assert.Equal("ES Dec30 NQ Dec30", opened["XTAPI instruments"]);
            Assert.Equal("ES Dec30 NQ Dec30", opened["legs"]);
            Assert.Equal("True", opened["legs are the adapter's instruments"]);
            Assert.Equal("True", opened["spread priced"]);
            using (var reader = new StreamReader(new GZipStream(File.OpenRead(FileIn("desk.gkwx")), CompressionMode.Decompress)))
                Assert.Contains(">last</a:Key>", reader.ReadToEnd());
        }

        [Fact]
        public void LocalWorkspaceOpensFromWorkspaceCentralWhetherItsContentIsGzippedOrNot()
        {
            Run("SavePlain", "trader", "trader-pass");
            // Plain content under the compressed extension: compression is told by the content.
            File.Copy(FileIn("plain.xml"), FileIn("plain.gkwx"));
            Assert.False(IsGzip(FileIn("plain.gkwx")));
            var opened = Run("OpenLocal", "trader", "trader-pass");
            Assert.Equal("mid=(Bid + Ask) / 2", opened["formulas"]);
            Assert.Equal("GK3 - plain.gkwx (" + files + ")", opened["title"]);
        }

        [Fact]
        public void WindowSavedOnAScreenThatIsGoneIsMovedBackFromTheRecoveryWindow()
        {
            Run("SavePlain", "trader", "trader-pass");
            // Saved with a second screen to the right of this one, and the order book on it.
            var workspace = XDocument.Load(FileIn("plain.xml"));
            XNamespace drawing = "http://schemas.datacontract.org/2004/07/System.Drawing";
            var width = workspace.Descendants().Single(x => x.Name.LocalName == "Screens").Descendants(drawing + "width").Single();
            workspace.Descendants().Single(x => x.Name.LocalName == "Bounds").Element(drawing + "x").Value = ((int)width + 100).ToString();
            width.Value = (2 * (int)width).ToString();
            workspace.Save(FileIn("second screen.xml"));

            var seen = Run("RecoverWindow", "trader", "trader-pass", FileIn("second screen.xml"));
            Assert.Equal("", seen["partly off"]);
            Assert.Equal("Order Book", seen["mostly off"]);
            Assert.Equal("0", seen["order books before"]);
            Assert.Equal("True", seen["order book on the screen"]);
        }

        [Fact]
        public void RemoteWorkspaceKeepsRevisionsOpensAtItsHeadAndIsDeleted()
        {
            var saved = Run("SaveRemote", "trader", "trader-pass");
            Assert.Equal("GK3 - desk", saved["title"]);
            Assert.Equal("first cut,", saved["revisions"]);

            var opened = Run("OpenRemoteAndDelete", "trader", "trader-pass");
            Assert.Equal("one=Bid two=Ask", opened["formulas"]);
            Assert.Equal("GK3 - desk", opened["title"]);
            Assert.Equal("", opened["listed after delete"]);
            Assert.Equal("0", opened["workspaces on the server"]);
            Assert.Equal("Could not save workspace: No such workspace of yours.", opened["saved after delete"]);
        }

        [Fact]
        public void SharedWorkspaceOpensForTheContactOnlyToReadAndIsUnshared()
        {
            var shared = Run("Share", "trader", "trader-pass");
            Assert.Equal("analyst", shared["shared with"]);
            Assert.Equal("", shared["after unshare"]);
            Assert.Equal("analyst", shared["shared again with"]);

            var opened = Run("OpenShared", "analyst", "analyst-pass");
            Assert.Equal("GK3 - desk", opened["title"]);
            Assert.Equal("one=Bid", opened["formulas"]);
            Assert.Equal("You do not have permission to write over this shared workspace", opened["save"]);
            Assert.Equal("1", opened["revisions"]);
        }

        [Fact]
        public void SoundManagerPlaysTheEventSoundOfCheckedAdaptersThroughTheMediaPlayer()
        {
            WriteWav(FileIn("submit.wav"), 3000);
            var heard = Run("Sounds", "trader", "trader-pass");
            Assert.Equal("submit.wav", heard["OrderSubmit"]);
            Assert.Equal("QuartzTypeLib.FilgraphManager", heard["preview"]);
            Assert.Equal("False", heard["submit unchecked"]);
            Assert.Equal("True", heard["submit checked"]);
            Assert.Equal("True", heard["played out"]);
        }

        [Fact]
        public void FormulaAuditAddsEditsAndRemovesNamedFormulas()
        {
            var seen = Run("FormulaAudit", "trader", "trader-pass");
            Assert.Equal("mid=(Bid + Ask) / 2", seen["added"]);
            Assert.Equal("mid=Last bid=Bid", seen["edited"]);
            Assert.Equal("", seen["removed"]);
        }

        [Fact]
        public void AdapterSettingsSaveLaunchAndCloseTheAdapter()
        {
            var seen = Run("AdapterSettings", "trader", "trader-pass");
            Assert.Equal("WELVANIX could not be launched; the audit trail says why. True", seen["failed launch"]);
            Assert.Equal("False", seen["saved"]);
            Assert.Equal("XTAPI is running.", seen["launched"]);
            Assert.Equal("XTAPI is not running.", seen["closed"]);
        }

        [Fact]
        public void AboutAuditTrailAndAlwaysOnTop()
        {
            var seen = Run("Launcher", "trader", "trader-pass");
            Assert.Equal("Logged in as trader", seen["about"]);
            Assert.Equal("True", seen["audit trail shown"]);
            Assert.Equal("True", seen["audit trail docked"]);
            Assert.Equal("False", seen["audit trail hidden"]);
            Assert.Equal("True True", seen["always on top"]);
            Assert.Equal("True", seen["audit trail on the launcher's thread"]);
            Assert.Equal("True", seen["always on top left as it was"]);
        }

        [Fact]
        public void InstrumentDropWindowPaintsItsTextAndClosesWithTheAdapter()
        {
            var seen = Run("DropWindow", "trader", "trader-pass");
            Assert.Equal("Drop instruments here", seen["drop window"]);
        }

        [Fact]
        public void OrderQuantityTypedInOneKeyIsTakenEachTime()
        {
            var seen = Run("TypeOrderQuantity", "trader", "trader-pass");
            Assert.Equal("7 8", seen["order quantity"]);
        }

        /// <summary>A config type with a field of each kind that the configurator edits.</summary>
        private class EveryKindConfig
        {
            [ConfigField(0, DisplayName = "Host", DefaultValue = "gateway")]
            public string Host { get; set; }
            [ConfigField(1, DisplayName = "Port")]
            public ushort Port { get; set; }
            [ConfigField(2, DisplayName = "Day")]
            public DayOfWeek Day { get; set; }
            [ConfigField(3, DisplayName = "Address", DefaultValue = "10.0.0.1")]
            public IPAddress Address { get; set; }
        }

        [Fact]
        public void AdapterConfiguratorEditsTextNumberEnumAndIPAddressFieldsAndShowsThemAgain()
        {
            var fields = typeof(EveryKindConfig).GetProperties()
                .Select(x => new ConfigField(x, (ConfigFieldAttribute)x.GetCustomAttributes(typeof(ConfigFieldAttribute), false)[0])).ToList();
            using (var form = new System.Windows.Forms.Form())
            {
                var configurator = new AdapterConfigurator();
                form.Controls.Add(configurator);
                form.Show();
                // an adapter without fields shows a message, which the fields then replace
                configurator.ConfigurableFields = new ConfigField[0];
                configurator.ConfigurableFields = new ConfigField[0];
                configurator.ConfigurableFields = fields;
                Assert.Empty(configurator.Controls.OfType<Label>());
                var controls = configurator.Controls.Cast<Control>().SelectMany(x => x.Controls.Cast<Control>()).ToList();
                controls.OfType<TextBox>().Single().Text = "backup";
                controls.OfType<NumericUpDown>().Single().Value = 8443;
                controls.OfType<ComboBox>().Single().SelectedIndex = Enum.GetNames(typeof(DayOfWeek)).OrderBy(x => x).ToList().IndexOf("Tuesday");
                controls.OfType<IPv4Control>().Single().IPAddress = IPAddress.Parse("192.168.1.20");
                configurator.CommitValues();
                Assert.Equal(new object[] { "backup", (ushort)8443, (int)DayOfWeek.Tuesday, IPAddress.Parse("192.168.1.20") }, fields.Select(x => x.Value));

                // Opened again, the settings show the values that were saved.
                var again = new AdapterConfigurator();
                form.Controls.Add(again);
                again.ConfigurableFields = fields;
                var shown = again.Controls.Cast<Control>().SelectMany(x => x.Controls.Cast<Control>()).ToList();
                Assert.Equal("192.168.1.20", shown.OfType<IPv4Control>().Single().IPAddress.ToString());
                Assert.Equal(8443, shown.OfType<NumericUpDown>().Single().Value);
            }
        }

        /// <summary>Writes a silent mono 8-bit WAV file of the given length.</summary>
        private static void WriteWav(string path, int milliseconds)
        {
            int rate = 8000, length = rate * milliseconds / 1000;
            using (var writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write("RIFF".ToCharArray());
                writer.Write(36 + length);
                writer.Write("WAVEfmt ".ToCharArray());
                writer.Write(16);
                writer.Write((short)1);
                writer.Write((short)1);
                writer.Write(rate);
                writer.Write(rate);
                writer.Write((short)1);
                writer.Write((short)8);
                writer.Write("data".ToCharArray());
                writer.Write(length);
                writer.Write(Enumerable.Repeat((byte)128, length).ToArray());
            }
        }
    }

    /// <summary>
    /// Runs the program in its domain and, once the launcher shows, plays the user through one of
    /// its scripts on a thread of its own; what the script saw comes back by name. The launcher is
    /// closed when the script ends, and any question on the way out is answered.
    /// </summary>
    /// <summary>
    /// The test assembly started as a program: runs one WorkspaceScript in a domain with the
    /// program's configuration and writes what it saw (or why it failed) to the result file.
    /// Arguments: result file, account service address, files folder, script, program arguments.
    /// </summary>
    public static class ScriptHost
    {
        public static void Main(string[] args)
        {
            var bin = AppDomain.CurrentDomain.BaseDirectory;
            var setup = new AppDomainSetup { ApplicationBase = bin, ConfigurationFile = Path.Combine(bin, "BRINENOR.GK3.exe.config") };
            var domain = AppDomain.CreateDomain("GK3", null, setup);
            object seen;
            try
            {
                // "-" is the program's start alone, as ProgramTests plays it.
                if (args[3] == "-")
                    seen = ((ProgramRunner)domain.CreateInstanceAndUnwrap(typeof(ProgramRunner).Assembly.FullName, typeof(ProgramRunner).FullName)).Run(args[1], args.Skip(4).ToArray());
                else
                    seen = ((WorkspaceScript)domain.CreateInstanceAndUnwrap(typeof(WorkspaceScript).Assembly.FullName, typeof(WorkspaceScript).FullName)).Run(args[1], args[2], args[3], args.Skip(4).ToArray());
            }
            catch (Exception x)
            {
                seen = new Dictionary<string, string> { { "!failure", x.Message } };
            }
            using (var stream = File.Create(args[0]))
                new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, seen);
            Environment.Exit(0);
        }

        /// <summary>
        /// Starts the test assembly as ScriptHost and returns what it wrote.
        /// </summary>
        public static object Run(string result, string address, string files, string script, string[] args)
        {
            var host = new System.Diagnostics.ProcessStartInfo("mono", string.Join(" ", new[] { typeof(ScriptHost).Assembly.Location, result, address, files, script }.Concat(args).Select(x => "\"" + x + "\"")))
            {
                UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true
            };
            using (var process = System.Diagnostics.Process.Start(host))
            {
                var output = process.StandardOutput.ReadToEndAsync();
                var error = process.StandardError.ReadToEndAsync();
                if (!process.WaitForExit(120000))
                {
                    process.Kill();
                    process.WaitForExit();
                }
                if (!File.Exists(result)) throw new Exception("The program ended with " + process.ExitCode + " and no result: " + error.Result + output.Result);
            }
            using (var stream = File.OpenRead(result))
            {
                var seen = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(stream);
                stream.Close();
                File.Delete(result);
                return seen;
            }
        }
    }

    public class WorkspaceScript : MarshalByRefObject
    {
        private readonly Dictionary<string, string> _seen = new Dictionary<string, string>();
        private MainForm _main;
        private string _files;

        public Dictionary<string, string> Run(string address, string files, string script, string[] args)
        {
            UserSession.ServiceAddress = new Uri(address);
            _files = files;
            string failure = null;
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (sender, e) =>
                {
                    _main = Application.OpenForms.OfType<MainForm>().FirstOrDefault(x => x.Visible);
                    if (_main == null) return;
                    timer.Stop();
                    new Thread(() =>
                    {
                        try
                        {
                            GetType().GetMethod(script).Invoke(this, null);
                        }
                        catch (TargetInvocationException x)
                        {
                            failure = x.InnerException.ToString();
                        }
                        Exit();
                    }) { IsBackground = true }.Start();
                };
                timer.Start();
                Program.Main(args);
            }
            if (failure != null) throw new Exception(failure);
            return _seen;
        }

        /// <summary>
        /// Mono runs a call posted while a dialog closes inside that dialog's modal loop, and a
        /// launcher closed there leaves its own loop without the quit it waits for: the launcher
        /// is closed from its own loop only.
        /// </summary>
        private void CloseMain()
        {
            if (!new System.Diagnostics.StackTrace().GetFrames().Any(x => x.GetMethod().Name == "ShowDialog")) _main.Close();
        }

        private void Exit()
        {
            _main.BeginInvoke(new Action(CloseMain));
            for (var end = DateTime.Now.AddSeconds(20); DateTime.Now < end; Thread.Sleep(100))
            {
                try
                {
                    Ui(() =>
                    {
                        var dialogs = Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(x => x.Modal).ToList();
                        foreach (var dialog in dialogs)
                            dialog.DialogResult = DialogResult.Cancel;
                        // A close that came while a dialog was up can be lost with it: closed again.
                        if (dialogs.Count == 0) CloseMain();
                    });
                }
                catch (Exception)
                {
                    // Gone, or between two handles (Mono makes a window's handle again for some changes).
                    if (_main.IsDisposed) return;
                }
            }
        }

        #region Playing the user

        private T Ui<T>(Func<T> func)
        {
            return (T)_main.Invoke(func);
        }

        private void Ui(Action action)
        {
            _main.Invoke(action);
        }

        /// <summary>For what opens a modal window, which the script then works.</summary>
        private void Later(Action action)
        {
            _main.BeginInvoke(action);
        }

        private void WaitFor(Func<bool> condition, string what)
        {
            for (var end = DateTime.Now.AddSeconds(20); !Ui(condition); Thread.Sleep(50))
                if (DateTime.Now > end)
                    throw new TimeoutException("Waited in vain for " + what);
        }

        private T Shown<T>() where T : System.Windows.Forms.Form
        {
            T form = null;
            WaitFor(() => (form = Application.OpenForms.OfType<T>().FirstOrDefault(x => x.Visible)) != null, typeof(T).Name);
            return form;
        }

        private static object Field(object target, string name)
        {
            for (var type = target.GetType(); ; type = type.BaseType)
            {
                var field = type.GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
                if (field != null) return field.GetValue(target);
            }
        }

        private static T Field<T>(object target, string name)
        {
            return (T)Field(target, name);
        }

        /// <summary>Calls a window's event handler as its control would.</summary>
        private static void Handle(object target, string handler)
        {
            target.GetType().GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, new object[] { null, EventArgs.Empty });
        }

        private static Button ButtonOf(Control parent, string text)
        {
            return parent.Controls.OfType<Button>().FirstOrDefault(x => x.Text == text)
                ?? parent.Controls.Cast<Control>().Select(x => ButtonOf(x, text)).FirstOrDefault(x => x != null);
        }

        private void Click(Control parent, string text)
        {
            Ui(() => ButtonOf(parent, text).PerformClick());
        }

        /// <summary>
        /// Has a file dialog start in the test's folder, as Mono's starts in the folder last used or
        /// else in a desktop folder that need not be there.
        /// </summary>
        private FileDialog InFolder(FileDialog dialog)
        {
            dialog.InitialDirectory = _files;
            return dialog;
        }

        /// <summary>Types the file's name into the open file dialog and presses Save or Open.</summary>
        private void ChooseFile(FileDialog dialog, string name)
        {
            var form = Field<System.Windows.Forms.Form>(dialog, "form");
            WaitFor(() => form.Visible, "the file dialog");
            Ui(() => Field<ComboBox>(dialog, "fileNameComboBox").Text = name);
            Later(() => Field<Button>(dialog, "openSaveButton").PerformClick());
            WaitFor(() => !form.Visible, "the file dialog to close");
        }

        private string FileIn(string name)
        {
            return Path.Combine(_files, name);
        }

        private string Formulas()
        {
            return string.Join(" ", Program.FormulaManager.Formulae.Select(x => x.Name + "=" + x.Formula));
        }

        private string MessageText()
        {
            System.Windows.Forms.Form box = null;
            WaitFor(() => (box = Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(x => x.GetType().Name == "MessageBoxForm")) != null, "a message");
            return Ui(() =>
            {
                var text = Field<string>(box, "msgbox_text");
                box.DialogResult = text.StartsWith("Are you sure", StringComparison.Ordinal) ? DialogResult.Yes : DialogResult.OK;
                return text;
            });
        }

        private static InstrumentIdentifier Future(string product)
        {
            return new InstrumentIdentifier("XTAPI", new[]
            {
                new InstrumentIdentifier.Facet("CME"), new InstrumentIdentifier.Facet("FUTURE", "Future"),
                new InstrumentIdentifier.Facet(product), new InstrumentIdentifier.Facet(product + " Dec30")
            });
        }

        private AdapterInfo LaunchXTAPI()
        {
            var adapter = Core.AdapterManager.Adapters["XTAPI"];
            adapter.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value = false;
            if (!adapter.Connect()) throw new Exception("XTAPI did not launch");
            return adapter;
        }

        private IInstrument OpenWithPrices(AdapterInfo adapter, string product)
        {
            var instrument = adapter.OpenInstrument(Future(product));
            WaitFor(() => instrument.DirectBid.IsValid && adapter.Accounts != null, product + " prices");
            return instrument;
        }

        /// <summary>Save As, to the account service under the given name.</summary>
        private void SaveRemote(string name, string comment)
        {
            Later(() => Handle(_main, "btnSaveWorkspaceAs_Click"));
            Click(Shown<SaveWorkSpaceDialogForm>(), "My Workspaces");
            var form = Shown<SaveRemoteWorkspaceForm>();
            // Workspace Central, made for the save, has its list of my workspaces before the save adds to it.
            WaitFor(() => !Field<BackgroundWorker>(Field(_main, "_workspaceCentralForm"), "bwMyWorkspaces").IsBusy, "my workspaces");
            Ui(() =>
            {
                var boxes = form.Controls.OfType<TextBox>().ToList();
                boxes[0].Text = name;
                boxes[1].Text = comment;
            });
            Click(form, "OK");
            WaitFor(() => _main.Text == "GK3 - " + name, "the saved workspace's name");
        }

        /// <summary>Open Workspace: Workspace Central, once its first list is there.</summary>
        private WorkspaceCentralForm OpenCentral()
        {
            Later(() => Handle(_main, "btnOpenWorkspace_Click"));
            var central = Shown<WorkspaceCentralForm>();
            WaitFor(() => !Field<BackgroundWorker>(central, "bwMyWorkspaces").IsBusy, "my workspaces");
            return central;
        }

        private static void Select(ListView list, string text)
        {
            list.Items.Cast<ListViewItem>().Single(x => x.Text == text).Selected = true;
        }

        #endregion

        #region Scripts

        public void SaveToFiles()
        {
            var adapter = LaunchXTAPI();
            var es = OpenWithPrices(adapter, "ES");
            var nq = OpenWithPrices(adapter, "NQ");
            var account = adapter.Accounts.First();
            var legs = new List<Leg> { new Leg(es, account, true, 1, 1, 1.0, 1), new Leg(nq, account, false, 1, -1, -1.0, 1) };
            Core.InstrumentSet.AddInstrument(new SpreadInstrument(Program.GetSpreadBanditCore(true),
                new InstrumentIdentifier("Spreader", new[] { new InstrumentIdentifier.Facet("ES-NQ") }), legs, 2, BRINENOR.SpreadBandit.PriceDisplayMode.Decimal,
                new SingleElement<Account>(new Account("SPREAD"))));
            Program.FormulaManager.Add("mid", "(Bid + Ask) / 2");
            Program.SoundManager.AddEventSound(GKEvent.OrderFilled, Sound.GetInstance(FileIn("fill.wav")));
            Ui(() => new OrderListForm { StartPosition = FormStartPosition.Manual, Bounds = new Rectangle(40, 50, 600, 300) }.Show());

            foreach (var name in new[] { "desk.xml", "desk.gkwx" })
            {
                var dialog = InFolder(Field<FileDialog>(_main, "saveWorkspaceDialog"));
                Later(() => Handle(_main, "btnSaveWorkspaceAs_Click"));
                Click(Shown<SaveWorkSpaceDialogForm>(), "Local File");
                ChooseFile(dialog, name);
                WaitFor(() => _main.Text.StartsWith("GK3 - " + name, StringComparison.Ordinal), "the saved file's name");
            }
            // Save writes over the file last saved.
            Program.FormulaManager.Add("wide", "Ask - Bid");
            Ui(() => Handle(_main, "btnSaveWorkspace_Click"));
            _seen["title"] = Ui(() => _main.Text);
        }

        public void ObserveOpened()
        {
            WaitFor(() => Program.FormulaManager.Formulae.Count == 2 && Core.InstrumentSet.Instruments.Consume(x => x.OfType<SpreadInstrument>().Any()),
                "the workspace's formulas and spread");
            var adapter = Core.AdapterManager.Adapters["XTAPI"];
            var spread = Core.InstrumentSet.Instruments.Consume(x => x.OfType<SpreadInstrument>().Single());
            WaitFor(() => adapter.GetInstruments().Count == 2 && spread.DirectBid.IsValid, "the adapter's instruments and the spread's price");
            _seen["order book"] = Ui(() => Application.OpenForms.OfType<OrderListForm>().Single().Bounds.ToString());
            _seen["formulas"] = Formulas();
            _seen["OrderFilled sound"] = Program.SoundManager.EventSounds[GKEvent.OrderFilled].FilePath;
            _seen["XTAPI launched"] = (adapter.Runtime != null).ToString();
            _seen["InstrumentDrop"] = adapter.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value.ToString();
            var instruments = adapter.GetInstruments().OrderBy(x => x.ShortDescription).ToList();
            _seen["XTAPI instruments"] = string.Join(" ", instruments.Select(x => x.ShortDescription));
            _seen["legs"] = string.Join(" ", spread.Legs.Select(x => x.Instrument.ShortDescription));
            _seen["legs are the adapter's instruments"] = spread.Legs.All(leg => instruments.Any(x => ReferenceEquals(x, leg.Instrument))).ToString();
            _seen["spread priced"] = spread.DirectBid.IsValid.ToString();
            // Save writes over the file that the workspace came from.
            Program.FormulaManager.Add("last", "Last");
            Ui(() => Handle(_main, "btnSaveWorkspace_Click"));
        }

        public void SavePlain()
        {
            Program.FormulaManager.Add("mid", "(Bid + Ask) / 2");
            Ui(() => new OrderListForm { StartPosition = FormStartPosition.Manual, Bounds = new Rectangle(40, 50, 600, 300) }.Show());
            var dialog = InFolder(Field<FileDialog>(_main, "saveWorkspaceDialog"));
            Later(() => Handle(_main, "btnSaveWorkspaceAs_Click"));
            Click(Shown<SaveWorkSpaceDialogForm>(), "Local File");
            ChooseFile(dialog, "plain.xml");
            WaitFor(() => File.Exists(FileIn("plain.xml")), "the saved file");
        }

        public void OpenLocal()
        {
            var dialog = InFolder(Field<FileDialog>(_main, "openWorkspaceDialog"));
            Click(OpenCentral(), "Browse");
            ChooseFile(dialog, "plain.gkwx");
            WaitFor(() => Program.FormulaManager.Formulae.Count == 1, "the workspace's formula");
            _seen["formulas"] = Formulas();
            _seen["title"] = Ui(() => _main.Text);
        }

        public void RecoverWindow()
        {
            var form = Shown<WorkspaceWindowsForm>();
            Func<string, string> titles = list => string.Join(",", Field<ObjectListView>(form, list).Objects.Cast<WorkspaceForm.WItem>().Select(x => x.Title));
            _seen["partly off"] = Ui(() => titles("objectListView1"));
            _seen["mostly off"] = Ui(() => titles("objectListView2"));
            _seen["order books before"] = Ui(() => Application.OpenForms.OfType<OrderListForm>().Count().ToString());
            Ui(() => Field<ObjectListView>(form, "objectListView2").Items[0].Selected = true);
            Ui(() => Field<Button>(form, "btnMoveSelected2").PerformClick());
            WaitFor(() => !form.Visible, "the recovery window to close");
            var orderBook = Shown<OrderListForm>();
            _seen["order book on the screen"] = Ui(() => Screen.PrimaryScreen.Bounds.Contains(orderBook.Location)).ToString();
        }

        public void SaveRemote()
        {
            Program.FormulaManager.Add("one", "Bid");
            SaveRemote("desk", "first cut");
            // Save commits a new revision of the workspace last saved.
            Program.FormulaManager.Add("two", "Ask");
            Ui(() => Handle(_main, "btnSaveWorkspace_Click"));
            string error;
            var workspace = Program.UserSession.GetWorkspaceList(out error).Single();
            _seen["revisions"] = string.Join(",", Program.UserSession.GetWorkspaceRevisionList(workspace.workspaceID, out error).Select(x => x.comment));
            _seen["title"] = Ui(() => _main.Text);
        }

        public void OpenRemoteAndDelete()
        {
            var central = OpenCentral();
            Ui(() => Select(Field<ListView>(central, "lvMyWorkspaces"), "desk"));
            Ui(() => Field<Button>(central, "btnOpenMyWorkspace").PerformClick());
            WaitFor(() => Program.FormulaManager.Formulae.Count == 2, "the head revision's formulas");
            _seen["formulas"] = Formulas();
            _seen["title"] = Ui(() => _main.Text);

            central = OpenCentral();
            var list = Field<ListView>(central, "lvMyWorkspaces");
            Ui(() => Select(list, "desk"));
            Later(() => Field<Button>(central, "btnDeleteWorkspace").PerformClick());
            MessageText();
            WaitFor(() => list.Items.Count == 0, "the deleted workspace to go");
            _seen["listed after delete"] = Ui(() => string.Join(",", list.Items.Cast<ListViewItem>().Select(x => x.Text)));
            string error;
            _seen["workspaces on the server"] = Program.UserSession.GetWorkspaceList(out error).Length.ToString();
            Click(central, "Close");
            // saving over the deleted workspace says why it could not
            Later(() => Handle(_main, "btnSaveWorkspace_Click"));
            _seen["saved after delete"] = MessageText();
        }

        public void Share()
        {
            Program.FormulaManager.Add("one", "Bid");
            SaveRemote("desk", "");
            var central = OpenCentral();
            Ui(() => Field<TabControl>(central, "tabControl").SelectedTab = Field<TabPage>(central, "tpShareWorkspaces"));
            var workspaces = Field<DataGridView>(central, "dgvSharedWorkspaces");
            var contacts = Field<DataGridView>(central, "dgvContacts");
            var share = Field<Button>(central, "btnShare");
            WaitFor(() => workspaces.Rows.Count == 1 && contacts.Rows.Count == 1, "workspaces and contacts");
            Ui(() => workspaces.Rows[0].Selected = true);
            WaitFor(() => contacts.Visible, "the contacts the workspace is shared with");
            Ui(() => contacts.Rows[0].Selected = true);
            string error;
            var workspace = Program.UserSession.GetWorkspaceList(out error).Single();
            Func<string> sharedWith = () => string.Join(",", Program.UserSession.GetContactsFromSharedWorkspace(workspace, out error).Select(x => x.name));
            foreach (var step in new[] { "shared with", "after unshare", "shared again with" })
            {
                var label = Ui(() => share.Text);
                Ui(() => share.PerformClick());
                WaitFor(() => share.Text != label, "the button to turn");
                _seen[step] = sharedWith();
            }
            Click(central, "Close");
        }

        public void OpenShared()
        {
            var central = OpenCentral();
            Ui(() => Field<TabControl>(central, "tabControl").SelectedTab = Field<TabPage>(central, "tpContactWorkspaces"));
            var list = Field<ListView>(central, "lvContactWorkspaces");
            WaitFor(() => list.Items.Count == 1 && list.Items[0].Tag != null, "the contacts' workspaces");
            Ui(() => Select(list, "desk"));
            Ui(() => Field<Button>(central, "btnOpenContactWorkspace").PerformClick());
            WaitFor(() => Program.FormulaManager.Formulae.Count == 1, "the shared workspace's formula");
            _seen["title"] = Ui(() => _main.Text);
            _seen["formulas"] = Formulas();
            Later(() => Handle(_main, "btnSaveWorkspace_Click"));
            _seen["save"] = MessageText();
            string error;
            var workspace = Program.UserSession.GetSharedWorkspaceList(out error).Single();
            _seen["revisions"] = Program.UserSession.GetWorkspaceRevisionList(workspace.workspaceID, out error).Length.ToString();
        }

        public void Sounds()
        {
            var adapter = LaunchXTAPI();
            var es = OpenWithPrices(adapter, "ES");
            Ui(() => Handle(_main, "btnSoundManager_Click"));
            var form = Shown<SoundManagerForm>();
            var events = Field<ListView>(form, "lvEvents");
            var sources = Field<CheckedListBox>(form, "clbSources");
            Ui(() => Select(events, "OrderSubmit"));
            var dialog = InFolder(Field<FileDialog>(form, "openSoundDialog"));
            Later(() => Field<Button>(form, "btnSet").PerformClick());
            ChooseFile(dialog, "submit.wav");
            WaitFor(() => events.Items.Cast<ListViewItem>().Single(x => x.Text == "OrderSubmit").SubItems[1].Text != "", "the event's sound");
            _seen["OrderSubmit"] = Ui(() => events.Items.Cast<ListViewItem>().Single(x => x.Text == "OrderSubmit").SubItems[1].Text);

            var sound = Program.SoundManager.EventSounds[GKEvent.OrderSubmit];
            var playing = Field<ICollection>(sound, "_playingSounds");
            Func<bool> isPlaying = () => { lock (Field(sound, "_playingSoundsListLock")) return playing.Count > 0; };
            Click(form, "Play");
            WaitFor(isPlaying, "the preview");
            lock (Field(sound, "_playingSoundsListLock")) _seen["preview"] = playing.Cast<Sound.IPlaying>().First().Filgraph.GetType().FullName;
            WaitFor(() => !isPlaying(), "the preview to end");

            Func<bool> submitHeard = () =>
            {
                var order = new Order(es, adapter.Accounts.First(), Side.Sell, OrderType.Limit, 1, OrderSource.Manual, "test", es.GetPrice(es.DirectAsk, 40));
                es.NewOrder(order);
                WaitFor(() => order.SimpleStatus == SimpleOrderStatus.Working, "the order working");
                // The sound starts on the submit event's own way through the program: a second's grace.
                var heard = false;
                for (var end = DateTime.Now.AddSeconds(1); !heard && DateTime.Now < end; Thread.Sleep(50))
                    heard = isPlaying();
                order.Cancel();
                WaitFor(() => !isPlaying(), "the sound to end");
                return heard;
            };
            Ui(() => sources.SetItemChecked(sources.Items.IndexOf("XTAPI"), false));
            _seen["submit unchecked"] = submitHeard().ToString();
            Ui(() => sources.SetItemChecked(sources.Items.IndexOf("XTAPI"), true));
            _seen["submit checked"] = submitHeard().ToString();
            _seen["played out"] = (!isPlaying()).ToString();
        }

        public void FormulaAudit()
        {
            Ui(() => Handle(_main, "btnFormulaAudit_Click"));
            var form = Shown<FormulaAuditForm>();
            var grid = Field<DataGridView>(form, "dgvFormulae");
            Ui(() =>
            {
                Field<TextBox>(form, "txtName").Text = "mid";
                Field<TextBox>(form, "txtFormula").Text = "(Bid + Ask) / 2";
            });
            Click(form, "Add");
            WaitFor(() => grid.Rows.Count == 1, "the formula's row");
            _seen["added"] = Formulas();
            Ui(() =>
            {
                Program.FormulaManager.Add("bid", "Bid");
                grid.CurrentCell = grid.Rows[0].Cells[1];
                grid.BeginEdit(true);
                grid.EditingControl.Text = "Last";
                // Enter ends the edit and goes to the row below
                typeof(DataGridView).GetMethod("ProcessDialogKey", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(grid, new object[] { Keys.Enter });
            });
            _seen["edited"] = Formulas();
            Ui(() => grid.SelectAll());
            Click(form, "Remove");
            _seen["removed"] = Formulas();
        }

        public void AdapterSettings()
        {
            Ui(() => Handle(_main, "btnAdapterSettings_Click"));
            var form = Shown<AdapterConfiguratorForm>();
            var state = Field<Label>(form, "lblState");
            var field = Core.AdapterManager.Adapters["XTAPI"].OfflineConfigFields.Single(x => x.Name == "InstrumentDrop");
            var tabs = Field<TabControl>(form, "tabAdapters");
            // the broker adapter stops at its licence check: its message is shown whole, so told where to look
            Ui(() => tabs.SelectedTab = tabs.TabPages.Cast<TabPage>().Single(x => x.Text == "WELVANIX"));
            Click(form, "Launch");
            WaitFor(() => state.Text.Contains("could not"), "the failed launch");
            _seen["failed launch"] = Ui(() => state.Text + " " + (TextRenderer.MeasureText(state.Text, state.Font, state.Size, TextFormatFlags.WordBreak).Height <= state.Height));
            Ui(() =>
            {
                tabs.SelectedTab = tabs.TabPages.Cast<TabPage>().Single(x => x.Text == "XTAPI");
                var configurator = tabs.SelectedTab.Controls.OfType<AdapterConfigurator>().Single();
                var checkBox = configurator.Controls.Cast<Control>().SelectMany(x => x.Controls.OfType<CheckBox>()).Single(x => x.Text == "Instrument Drop");
                checkBox.Checked = false;
                // Set back behind the editor's back, so that only Save can make it false again.
                field.Value = true;
            });
            Click(form, "Save");
            _seen["saved"] = field.Value.ToString();
            Click(form, "Launch");
            WaitFor(() => state.Text.EndsWith(" running.", StringComparison.Ordinal), "the launch");
            _seen["launched"] = Ui(() => state.Text);
            Click(form, "Close");
            WaitFor(() => state.Text.EndsWith("not running.", StringComparison.Ordinal), "the adapter to close");
            _seen["closed"] = Ui(() => state.Text);
        }

        public void Launcher()
        {
            Ui(() => Handle(_main, "btnAbout_Click"));
            _seen["about"] = Ui(() => Field<Label>(Shown<AboutForm>(), "lblUser").Text);
            Click(Shown<AboutForm>(), "OK");

            var button = Field<Button>(_main, "btnAuditTrail");
            WaitFor(() => button.Enabled, "the audit trail");
            var auditTrail = Field<AuditTrailForm>(_main, "_auditTrailForm");
            Func<bool> shown = () => auditTrail.Visible;
            // A warning logged at start shows the audit trail by itself: the toggle starts from hidden.
            if (shown())
            {
                Ui(() => button.PerformClick());
                WaitFor(() => button.Enabled && !shown(), "the audit trail hidden first");
            }
            foreach (var step in new[] { "audit trail shown", "audit trail hidden" })
            {
                var wasShown = shown();
                Ui(() => button.PerformClick());
                WaitFor(() => button.Enabled && shown() != wasShown, step);
                _seen[step] = shown().ToString();
                if (shown())
                    _seen["audit trail docked"] = Ui(() => auditTrail.Location == new Point(_main.Bounds.Right, _main.Bounds.Top)).ToString();
            }

            // the mouse over the button and off it again leaves its background as it was
            var onTop = Field<CheckBox>(_main, "chkAlwaysOnTop");
            _seen["always on top left as it was"] = Ui(() =>
            {
                var back = onTop.BackColor;
                foreach (var handler in new[] { "OnMouseEnter", "OnMouseLeave" })
                    typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(onTop, new object[] { EventArgs.Empty });
                return (onTop.BackColor == back).ToString();
            });
            Ui(() => onTop.Checked = true);
            WaitFor(() => auditTrail.TopMost, "the audit trail on top");
            _seen["always on top"] = Ui(() => _main.TopMost + " " + auditTrail.TopMost);
            // Under Mono one thread pumps the program's windows.
            _seen["audit trail on the launcher's thread"] = Ui(() => !auditTrail.InvokeRequired).ToString();
        }

        public void DropWindow()
        {
            var adapter = Core.AdapterManager.Adapters["XTAPI"];
            adapter.OfflineConfigFields.Single(x => x.Name == "InstrumentDrop").Value = true;
            if (!adapter.Connect()) throw new Exception("XTAPI did not launch");
            System.Windows.Forms.Form drop = null;
            WaitFor(() => (drop = Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(x => x.Text == "XTAPI" && x.Visible)) != null, "the drop window");
            var label = drop.Controls.OfType<Label>().Single();
            var painted = false;
            Ui(() =>
            {
                label.Paint += delegate { painted = true; };
                label.Invalidate();
            });
            WaitFor(() => painted, "the drop window's text painted");
            _seen["drop window"] = label.Text;
            adapter.Disconnect();
            WaitFor(() => drop.IsDisposed, "the drop window closed with the adapter");
        }

        public void TypeOrderQuantity()
        {
            Ui(() => Handle(_main, "cmiBookStacker_Click"));
            var builder = Shown<BookStackerForm>();
            var quantity = Field<NumericUpDown>(builder, "nudOrderQty");
            var box = quantity.Controls.OfType<TextBox>().Single();
            var orders = Field<TabPage>(builder, "tpOrders");
            var typed = new List<decimal>();
            foreach (var key in new[] { "7", "8" })
            {
                // Each key is sent once the one before it is taken.
                Ui(() =>
                {
                    builder.Activate();
                    ((TabControl)orders.Parent).SelectedTab = orders;
                    quantity.Focus();
                });
                WaitFor(() => System.Windows.Forms.Form.ActiveForm == builder && box.Focused, "the order quantity's box focused");
                Ui(() => SendKeys.Send("^a"));
                WaitFor(() => box.SelectionLength == box.Text.Length, "the text selected");
                Ui(() => SendKeys.Send(key));
                WaitFor(() => box.Text == key, "the key typed");
                Ui(() => SendKeys.Send("{TAB}"));
                WaitFor(() => !box.Focused, "the box left");
                typed.Add(Ui(() => quantity.Value));
            }
            _seen["order quantity"] = string.Join(" ", typed);
            Ui(builder.Close);
        }

        #endregion
    }
}
