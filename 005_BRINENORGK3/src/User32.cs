using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3
{
    /// <summary>
    /// Window helpers over user32: flashing a window, its system menu, and pausing its drawing.
    /// Off Windows each reaches the same result through WinForms itself.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal static class User32
    {
        public enum MenuItem
        {
            SC_CLOSE = 0xF060
        }

        private const int WM_SETREDRAW = 0x000B;
        private const uint FLASHW_ALL = 3, MF_BYCOMMAND = 0, MF_GRAYED = 1;

        [StructLayout(LayoutKind.Sequential)]
        private struct FLASHWINFO
        {
            public uint cbSize;
            public IntPtr hwnd;
            public uint dwFlags;
            public uint uCount;
            public uint dwTimeout;
        }

        [DllImport("user32.dll")]
        private static extern bool FlashWindowEx(ref FLASHWINFO info);

        [DllImport("user32.dll", EntryPoint = "GetSystemMenu")]
        private static extern IntPtr Win32GetSystemMenu(IntPtr hWnd, bool revert);

        [DllImport("user32.dll")]
        private static extern bool EnableMenuItem(IntPtr menu, uint item, uint enable);

        [DllImport("user32.dll")]
        private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        /// <summary>Draws the user's eye to the window; off Windows by bringing it to the front.</summary>
        public static void Flash(Form form, int count)
        {
            if (!NativeMethods.IsWindows)
            {
                form.Activate();
                return;
            }
            var info = new FLASHWINFO { hwnd = form.Handle, dwFlags = FLASHW_ALL, uCount = (uint)count };
            info.cbSize = (uint)Marshal.SizeOf(info);
            FlashWindowEx(ref info);
        }

        public static SystemMenu GetSystemMenu(Form form)
        {
            return new SystemMenu(form);
        }

        /// <summary>The window's system menu (the menu behind its title-bar buttons).</summary>
        public class SystemMenu
        {
            private readonly Form _form;

            public SystemMenu(Form form)
            {
                _form = form;
            }

            /// <summary>Greys out an item; off Windows, disabling Close takes the title-bar buttons away.</summary>
            public void DisableItem(MenuItem item)
            {
                if (NativeMethods.IsWindows)
                    EnableMenuItem(Win32GetSystemMenu(_form.Handle, false), (uint)item, MF_BYCOMMAND | MF_GRAYED);
                else if (item == MenuItem.SC_CLOSE)
                    _form.ControlBox = false;
            }
        }

        /// <summary>Stops the control from drawing while it is changed in many steps.</summary>
        public static void SuspendDrawing(Control control)
        {
            if (NativeMethods.IsWindows)
                SendMessage(control.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero);
            else
                control.SuspendLayout();
        }

        /// <summary>Lets the control draw again, and redraws it at once when redraw is set.</summary>
        public static void ResumeDrawing(Control control, bool redraw)
        {
            if (NativeMethods.IsWindows)
                SendMessage(control.Handle, WM_SETREDRAW, new IntPtr(1), IntPtr.Zero);
            else
                control.ResumeLayout();
            if (redraw) control.Refresh();
        }
    }
}
