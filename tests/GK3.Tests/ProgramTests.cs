using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BRINENOR.GK3;
using BRINENOR.GK3.Forms;
using JALVANEX;
using Xunit;
using GK3Form = BRINENOR.GK3.Forms.Form;

namespace GK3.Tests
{
    /// <summary>
    /// Part 005's start and its window manager. The program runs in a process of its own
    /// (ScriptHost), in a domain with the program's own configuration file; the account stand-in
    /// serves it from this domain on a free loopback port.
    /// </summary>
    [Collection("Core")]
    public class ProgramTests : IDisposable
    {
        private readonly AccountStandIn service = new AccountStandIn();

        public ProgramTests()
        {
            Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Adapters"));
        }

        public void Dispose()
        {
            service.Dispose();
        }

        private ProgramRunner.Result Run(params string[] args)
        {
            var result = ScriptHost.Run(Path.Combine(service.DataFolder, "program.result"), service.Address, service.DataFolder, "-", args);
            if (result is Dictionary<string, string>) throw new Exception(((Dictionary<string, string>)result)["!failure"]);
            return (ProgramRunner.Result)result;
        }

        [Fact]
        public void StartShowsTheLauncherLoggedInAndEndsWhenItCloses()
        {
            var result = Run("trader", "trader-pass");
            Assert.True(result.LauncherShown);
            Assert.Equal("trader", result.User);
            Assert.Equal(0, result.ExitCode);
        }

        [Fact]
        public void FailedLoginEndsTheProgramWithItsMessage()
        {
            var result = Run("trader", "analyst-pass");
            Assert.False(result.LauncherShown);
            Assert.Contains("Wrong user name or password.", result.Message);
            Assert.Equal(1, result.ExitCode);
        }

        [Fact]
        public void WindowManagerKeepsTheWindowsFrontToBackAndMinimizesAndRestoresThem()
        {
            var windowManager = new WindowManager();
            using (var back = new ActivatedForm { Text = "back" })
            using (var front = new ActivatedForm { Text = "front" })
            {
                windowManager.Add(back);
                windowManager.Add(front);
                Assert.Equal(new System.Windows.Forms.Form[] { front, back }, windowManager.ZOrderList);
                back.Show();
                front.Show();
                back.RaiseActivated();
                Assert.Equal(new System.Windows.Forms.Form[] { back, front }, windowManager.ZOrderList);
                Assert.Same(windowManager.ZOrderList.First(), back.ZOrderNode.List.First.Value);

                windowManager.MinimizeAllWindows();
                Settle(() => back.WindowState == FormWindowState.Minimized && front.WindowState == FormWindowState.Minimized);
                Assert.All(new[] { back, front }, x => Assert.Equal(FormWindowState.Minimized, x.WindowState));
                windowManager.RestoreAllWindows();
                Settle(() => back.WindowState == FormWindowState.Normal && front.WindowState == FormWindowState.Normal);
                Assert.All(new[] { back, front }, x => Assert.Equal(FormWindowState.Normal, x.WindowState));

                back.Close();
                Assert.Equal(new System.Windows.Forms.Form[] { front }, windowManager.ZOrderList);
            }
        }

        /// <summary>Lets the window manager (.ci/run starts one on the test display) answer, for up to three seconds.</summary>
        private static void Settle(Func<bool> done)
        {
            for (var end = DateTime.Now.AddSeconds(3); DateTime.Now < end && !done(); System.Threading.Thread.Sleep(20))
                Application.DoEvents();
        }
    }

    /// <summary>
    /// A window that the test activates as the windowing system would, by raising Activated.
    /// </summary>
    class ActivatedForm : GK3Form
    {
        public void RaiseActivated()
        {
            OnActivated(EventArgs.Empty);
        }
    }

    /// <summary>
    /// Runs the program in its domain and plays the user: it closes the launcher once it shows, or
    /// reads and closes the message box that a failed start shows.
    /// </summary>
    public class ProgramRunner : MarshalByRefObject
    {
        [Serializable]
        public class Result
        {
            public int ExitCode;
            public bool LauncherShown;
            public string User;
            public string Message;
        }

        public Result Run(string address, string[] args)
        {
            UserSession.ServiceAddress = new Uri(address);
            var result = new Result();
            using (var timer = new Timer { Interval = 200 })
            {
                timer.Tick += (sender, e) =>
                {
                    foreach (System.Windows.Forms.Form form in Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList())
                    {
                        if (form is MainForm && form.Visible)
                        {
                            timer.Stop();
                            result.LauncherShown = true;
                            result.User = Program.UserSession.Username;
                            form.Close();
                        }
                        else if (form.GetType().Name == "MessageBoxForm")
                        {
                            timer.Stop();
                            result.Message = (string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                            form.DialogResult = DialogResult.OK;
                        }
                    }
                };
                timer.Start();
                result.ExitCode = Program.Main(args);
            }
            return result;
        }
    }
}
