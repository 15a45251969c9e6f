using System;
using System.Windows.Forms;

namespace BRINENOR.GK3
{
    /// <summary>
    /// Reaches for the framework's internal members that some controls use to go faster. Mono's
    /// WinForms lacks them; there the member is null and the control does the same through the
    /// framework's public members.
    /// </summary>
    internal static class FrameworkInternals
    {
        /// <summary>The exposed member, or null when the framework has no such member.</summary>
        public static T TryExpose<T>(Func<T> expose) where T : class
        {
            try { return expose(); }
            catch (ArgumentException) { return null; }
        }

        /// <summary>
        /// AutoValidate.EnableAllowFocusChange for the controls below the container: Mono keeps the
        /// focus on a control whose validation fails, whatever AutoValidate says, and swallows the
        /// click that tried to move it. There the failure of the active control, the one being
        /// left, no longer holds the focus (its handlers still run); ValidateChildren still fails.
        /// </summary>
        public static void AllowFocusChange(Control container)
        {
            if (NativeMethods.IsWindows) return;
            foreach (Control control in container.Controls)
            {
                control.Validating += (sender, e) => e.Cancel &= ((Control)sender).GetContainerControl().ActiveControl != sender;
                AllowFocusChange(control);
            }
        }
    }
}
