using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Forms;

namespace BRINENOR.GK3
{
    /// <summary>
    /// Knows the program's open windows and their z-order (the last activated first): the windows
    /// of the program's own Form class and the workspace windows. It minimizes and restores them
    /// all, colours every depth window alike, and saves the workspace windows to a workspace and
    /// opens them again from one. Windows may live on other threads, so the lists are locked.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class WindowManager
    {
        private readonly object _lock = new object();
        /// <summary>The program's Form windows, front first; each holds its node as ZOrderNode.</summary>
        private readonly LinkedList<Forms.Form> _forms = new LinkedList<Forms.Form>();
        /// <summary>Every registered window with the time it came to the front.</summary>
        private readonly Dictionary<System.Windows.Forms.Form, long> _activated = new Dictionary<System.Windows.Forms.Form, long>();
        /// <summary>The windows that MinimizeAllWindows minimized, with the state to restore them to.</summary>
        private readonly Dictionary<System.Windows.Forms.Form, FormWindowState> _minimized = new Dictionary<System.Windows.Forms.Form, FormWindowState>();
        private long _activationCount;

        public void Add(Forms.Form form)
        {
            lock (_lock) form.ZOrderNode = _forms.AddFirst(form);
            Track(form);
        }

        public void Add(WorkspaceForm form)
        {
            Track(form);
        }

        private void Track(System.Windows.Forms.Form form)
        {
            BringToFront(form);
            form.Activated += (sender, e) => BringToFront(form);
            form.FormClosed += (sender, e) => Remove(form);
        }

        private void BringToFront(System.Windows.Forms.Form form)
        {
            lock (_lock)
            {
                _activated[form] = ++_activationCount;
                var node = (form as Forms.Form)?.ZOrderNode;
                if (node != null && node.List == _forms && node != _forms.First)
                {
                    _forms.Remove(node);
                    _forms.AddFirst(node);
                }
            }
        }

        private void Remove(System.Windows.Forms.Form form)
        {
            lock (_lock)
            {
                _activated.Remove(form);
                _minimized.Remove(form);
                var node = (form as Forms.Form)?.ZOrderNode;
                if (node != null && node.List == _forms) _forms.Remove(node);
            }
        }

        /// <summary>The open windows, front to back.</summary>
        public IEnumerable<System.Windows.Forms.Form> ZOrderList
        {
            get
            {
                lock (_lock) return _activated.OrderByDescending(pair => pair.Value).Select(pair => pair.Key).ToList();
            }
        }

        /// <summary>Minimizes every shown window but the launcher, remembering each one's state.</summary>
        public void MinimizeAllWindows()
        {
            foreach (var form in ZOrderList.Where(form => !(form is MainForm)))
            {
                RunOnFormThread(form, () =>
                {
                    if (!form.Visible || form.WindowState == FormWindowState.Minimized) return;
                    lock (_lock) _minimized[form] = form.WindowState;
                    form.WindowState = FormWindowState.Minimized;
                });
            }
        }

        /// <summary>Gives the windows that MinimizeAllWindows minimized their states back, back to front.</summary>
        public void RestoreAllWindows()
        {
            List<KeyValuePair<System.Windows.Forms.Form, FormWindowState>> minimized;
            lock (_lock)
            {
                minimized = _minimized.ToList();
                _minimized.Clear();
            }
            var order = ZOrderList.ToList();
            foreach (var pair in minimized.OrderByDescending(pair => order.IndexOf(pair.Key)))
            {
                var form = pair.Key;
                RunOnFormThread(form, () =>
                {
                    if (form.WindowState == FormWindowState.Minimized) form.WindowState = pair.Value;
                });
            }
        }

        /// <summary>Gives every open depth window the colours of the template ladder.</summary>
        public void ColorizeMDWindows(InstrumentDepthControl template)
        {
            foreach (var form in ZOrderList.OfType<InstrumentDepthForm>())
            {
                var depthForm = form;
                RunOnFormThread(depthForm, () => depthForm.CopyColorsFrom(template));
            }
        }

        /// <summary>The open workspace windows, back to front, so that opening them in order stacks them as they were.</summary>
        public WorkspaceForm.WItem[] ToWorkspace()
        {
            return ZOrderList.OfType<WorkspaceForm>().Reverse().Select(form => form.ToWorkspace()).ToArray();
        }

        /// <summary>
        /// Opens the saved windows that land on a screen. Those that land partly or mostly off every
        /// screen are listed in the recovery window, where the user shows, moves or drops them.
        /// </summary>
        public void FromWorkspace(IList<WorkspaceForm.WItem> unaffectedWindows, IList<WorkspaceForm.WItem> partiallyAffectedWindows,
            IList<WorkspaceForm.WItem> heavilyAffectedWindows)
        {
            var mainThread = Program.MainThread;
            if (mainThread != null && mainThread.InvokeRequired)
            {
                mainThread.Invoke(new Action(() => FromWorkspace(unaffectedWindows, partiallyAffectedWindows, heavilyAffectedWindows)), null);
                return;
            }
            foreach (var wItem in unaffectedWindows)
                WorkspaceForm.WItem.Load(wItem);
            if (partiallyAffectedWindows.Count + heavilyAffectedWindows.Count > 0)
                new WorkspaceWindowsForm(partiallyAffectedWindows, heavilyAffectedWindows).Show();
        }

        private static void RunOnFormThread(System.Windows.Forms.Form form, Action action)
        {
            if (form.IsDisposed) return;
            if (form.InvokeRequired)
                form.BeginInvoke(action);
            else
                action();
        }
    }
}
