using System;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3
{
    /// <summary>
    /// The Win32 calls of the program. Where user32, dwmapi and shlwapi are missing (Mono off
    /// Windows), each call reaches the same result in managed code.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal static class NativeMethods
    {
        internal static readonly bool IsWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;

        [Flags]
        public enum MOUSEEVENTF
        {
            LEFTDOWN = 0x0002,
            LEFTUP = 0x0004
        }

        [DllImport("user32.dll", EntryPoint = "IsWindowVisible")]
        private static extern bool Win32IsWindowVisible(IntPtr hWnd);

        [DllImport("dwmapi.dll", EntryPoint = "DwmIsCompositionEnabled", PreserveSig = false)]
        private static extern void Win32DwmIsCompositionEnabled(out bool enabled);

        [DllImport("shlwapi.dll", EntryPoint = "StrCmpLogicalW", CharSet = CharSet.Unicode)]
        private static extern int Win32StrCmpLogicalW(string x, string y);

        [DllImport("user32.dll", EntryPoint = "mouse_event")]
        private static extern void Win32MouseEvent(MOUSEEVENTF flags, int dx, int dy, int data, IntPtr extraInfo);

        public static bool IsWindowVisible(IntPtr hWnd)
        {
            if (IsWindows) return Win32IsWindowVisible(hWnd);
            Control control = Control.FromHandle(hWnd);
            return control != null && control.Visible;
        }

        /// <summary>Off Windows there is no desktop composition.</summary>
        public static void DwmIsCompositionEnabled(out bool enabled)
        {
            enabled = false;
            if (IsWindows) Win32DwmIsCompositionEnabled(out enabled);
        }

        /// <summary>
        /// Natural order, ignoring case: runs of digits compare as numbers, so "9" comes before "10".
        /// </summary>
        public static int StrCmpLogicalW(string x, string y)
        {
            if (IsWindows) return Win32StrCmpLogicalW(x, y);
            int i = 0, j = 0;
            while (i < x.Length && j < y.Length)
            {
                if (char.IsDigit(x[i]) && char.IsDigit(y[j]))
                {
                    int iEnd = i, jEnd = j;
                    while (iEnd < x.Length && char.IsDigit(x[iEnd])) iEnd++;
                    while (jEnd < y.Length && char.IsDigit(y[jEnd])) jEnd++;
                    string xDigits = x.Substring(i, iEnd - i).TrimStart('0'), yDigits = y.Substring(j, jEnd - j).TrimStart('0');
                    int result = xDigits.Length != yDigits.Length ? xDigits.Length.CompareTo(yDigits.Length) : string.CompareOrdinal(xDigits, yDigits);
                    if (result != 0) return result;
                    i = iEnd;
                    j = jEnd;
                }
                else
                {
                    int result = string.Compare(x, i, y, j, 1, StringComparison.CurrentCultureIgnoreCase);
                    if (result != 0) return result;
                    i++;
                    j++;
                }
            }
            return (x.Length - i).CompareTo(y.Length - j);
        }

        /// <summary>
        /// The class registered under a class id. There is no COM off Windows, so there it is the
        /// program's own class that carries that id.
        /// </summary>
        public static Type GetTypeFromCLSID(Guid clsid)
        {
            if (IsWindows) return Marshal.GetTypeFromCLSID(clsid);
            return typeof(NativeMethods).Assembly.GetTypes().First(type => type.IsClass && type.IsDefined(typeof(GuidAttribute), false) && type.GUID == clsid);
        }

        private static Timer s_dragTimer;
        private static Form s_dragForm;
        private static Size s_dragOffset;

        /// <summary>
        /// Off Windows, a left press at the cursor makes the window under it follow the cursor for
        /// as long as the left button is held, as a press on its title bar would; a release ends that.
        /// </summary>
        public static void mouse_event(MOUSEEVENTF flags, int dx, int dy, int data, IntPtr extraInfo)
        {
            if (IsWindows)
            {
                Win32MouseEvent(flags, dx, dy, data, extraInfo);
                return;
            }
            if ((flags & MOUSEEVENTF.LEFTUP) != 0 && s_dragTimer != null) s_dragTimer.Stop();
            if ((flags & MOUSEEVENTF.LEFTDOWN) == 0) return;
            Point cursor = Cursor.Position;
            s_dragForm = Application.OpenForms.Cast<Form>().LastOrDefault(form => form.Visible && form.Bounds.Contains(cursor));
            if (s_dragForm == null) return;
            s_dragOffset = new Size(s_dragForm.Left - cursor.X, s_dragForm.Top - cursor.Y);
            if (s_dragTimer == null)
            {
                s_dragTimer = new Timer { Interval = 15 };
                s_dragTimer.Tick += delegate
                {
                    if ((Control.MouseButtons & MouseButtons.Left) == 0 || s_dragForm.IsDisposed)
                        s_dragTimer.Stop();
                    else
                        s_dragForm.Location = Cursor.Position + s_dragOffset;
                };
            }
            s_dragTimer.Start();
        }
    }

    /// <summary>
    /// Window messages and styles that the program names.
    /// </summary>
    internal enum MouseMessages
    {
        WM_KEYDOWN = 0x0100,
        WM_LBUTTONDOWN = 0x0201,
        WM_RBUTTONDOWN = 0x0204
    }

    [Flags]
    internal enum ExtendedWindowStyles
    {
        WS_EX_TOPMOST = 0x00000008,
        WS_EX_TRANSPARENT = 0x00000020,
        WS_EX_LAYERED = 0x00080000
    }
}
