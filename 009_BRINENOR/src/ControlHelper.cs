/*
 * Extension methods for WinForms controls that convert points to the outermost containing form or
 * to the screen, run work on a control's UI thread, and suspend layout for a scoped block.
 * ScreenOffset builds on ClientOffset. The Post and Send methods share the same guards: a control
 * without a handle gives false, and a control disposed before the queued delegate runs skips the
 * work.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BRINENOR
{
    public static class ControlHelper
    {
        public static Point ClientOffset(this Control @this, Point p)
        {
            if (@this == null)
                throw new NullReferenceException();

            // Walk up through forms nested in other forms until a form has no parent form, so
            // parentForm ends as the outermost form.
            Form parentForm = null;
            Form currentForm = @this.FindForm();

            do
            {
                parentForm = currentForm;
                currentForm = parentForm.Parent == null ? null : parentForm.Parent.FindForm();
            }
            while (currentForm != null);

            var control = @this;

            // Sum each Location from this control up to, but not including, that form. Example: p
            // (0,0) in a control at (10,5) inside a panel at (100,50) on the form gives (110,55).
            while (control != parentForm)
            {
                p.Offset(control.Location);
                control = control.Parent;
            }

            return p;
        }

        public static Point ScreenOffset(this Control @this, Point p)
        {
            if (@this == null)
                throw new NullReferenceException();

            Form outerForm = @this.FindForm();
            while (outerForm.Parent != null && outerForm.Parent.FindForm() != null)
                outerForm = outerForm.Parent.FindForm();

            return outerForm.PointToScreen(@this.ClientOffset(p));
        }

        public static Point CenterOffset(this Control @this)
        {
            if (@this == null)
                throw new NullReferenceException();

            // Integer division truncates, so a width of 75 gives 37.
            return new Point(@this.Width / 2, @this.Height / 2);
        }

        public static bool Post(this Control @this, Action action)
        {
            if (@this == null)
                throw new NullReferenceException();

            // BeginInvoke needs a window handle, so without one the action is not queued.
            if (!@this.IsHandleCreated)
                return false;

            try
            {
                @this.BeginInvoke((Action<Action>)((Action action1) =>
                {
                    if (@this.IsDisposed)
                        return;

                    action1();
                }), action);

                // True means the action was queued, not that it ran.
                return true;
            }
            catch (InvalidOperationException)
            {
                return false;
            }
        }

        public static bool Send<T>(this Control @this, Func<T> func, out T result)
        {
            bool executed;
            var result1 = default(T);

            if (!@this.IsHandleCreated)
            {
                executed = false;
            }
            else
            {
                try
                {
                    executed = false;
                    // Invoke blocks until the delegate has run on the UI thread, so result1 and
                    // executed are set before they are read below. The result stays default(T)
                    // when nothing ran.
                    @this.Invoke((Action<Func<T>>)((Func<T> func1) =>
                    {
                        if (@this.IsDisposed)
                            return;

                        result1 = func1();
                        executed = true;
                    }), func);
                }
                catch (InvalidOperationException)
                {
                    executed = false;
                }
            }

            result = result1;
            return executed;
        }

        public static bool Send(this Control @this, Action action)
        {
            if (!@this.IsHandleCreated)
                return false;

            try
            {
                var executed = false;

                @this.Invoke((Action<Action>)((Action action1) =>
                {
                    if (@this.IsDisposed)
                        return;

                    action1();
                    executed = true;
                }), action);

                return executed;
            }
            catch (InvalidOperationException)
            {
                return false;
            }
        }

        public static IDisposable SuspendLayoutBlock(this Control @this)
        {
            @this.SuspendLayout();
            return new DisposeAction(() => @this.ResumeLayout());
        }
    }
}
