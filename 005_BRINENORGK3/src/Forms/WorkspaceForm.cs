/*
 * Base form whose windows register with Program.WindowManager when it exists and can be saved to
 * and restored from a serializable WItem. ToWorkspace records the form's type name, title,
 * visibility, window state and normal bounds. WItem.Load looks the type up in the executing
 * assembly and creates it. It then builds a Loader, or a subclass named by LoaderType, and that
 * constructor applies the saved values to the new form.
 */
using System;
using System.Windows.Forms;
using System.Runtime.Serialization;
using System.Drawing;

namespace BRINENOR.GK3.Forms
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    class WorkspaceForm : System.Windows.Forms.Form
    {
        public WorkspaceForm()
        {
            if (Program.WindowManager != null)
            {
                Program.WindowManager.Add(this);
            }
        }

        public virtual WItem ToWorkspace()
        {
            return new WItem(this);
        }

        [DataContract]
        public class WItem
        {
            [DataMember]
            public string Type;

            [DataMember]
            public string Title;

            [DataMember]
            public bool Visible;

            [DataMember]
            public FormWindowState WindowState;

            [DataMember]
            public System.Drawing.Rectangle Bounds;

            public WItem(WorkspaceForm workspaceForm)
            {
                // A LoaderType override must be Loader or derive from it, and the form must come
                // from the executing assembly, or the snapshot is refused with an exception. This
                // matches the assembly that Load searches.
                if (!typeof(Loader).IsAssignableFrom(LoaderType))
                {
                    throw new Exception();
                }
                if (workspaceForm.GetType().Assembly != System.Reflection.Assembly.GetExecutingAssembly())
                {
                    throw new Exception();
                }
                Type = workspaceForm.GetType().FullName;
                Title = workspaceForm.Text;
                Visible = workspaceForm.Visible;
                // A maximized or minimized form stores its RestoreBounds, so restoring it puts the
                // normal-size window back where it was.
                Bounds = (workspaceForm.WindowState == FormWindowState.Normal) ? workspaceForm.Bounds : workspaceForm.RestoreBounds;
                WindowState = workspaceForm.WindowState;
            }

            public static WorkspaceForm Load(WItem item)
            {
                // An unknown type name makes Load return null and create no form. Callers must
                // check for null.
                Type type = System.Reflection.Assembly.GetExecutingAssembly().GetType(item.Type);
                if (type == null)
                {
                    return null;
                }
                WorkspaceForm workspaceForm = (WorkspaceForm)Activator.CreateInstance(type);
                // The instance is not kept. All the work happens in the Loader constructor, which
                // sets the form's properties, with StartPosition set to Manual so the saved Bounds
                // are applied.
                Activator.CreateInstance(item.LoaderType, item, workspaceForm);
                return workspaceForm;
            }

            public virtual void Destroy()
            {
            }

            protected virtual Type LoaderType
            {
                get { return typeof(Loader); }
            }

            protected class Loader
            {
                public Loader(WItem wItem, WorkspaceForm workspaceForm)
                {
                    workspaceForm.Text = wItem.Title;
                    workspaceForm.StartPosition = FormStartPosition.Manual;
                    workspaceForm.Bounds = wItem.Bounds;
                    workspaceForm.WindowState = wItem.WindowState;
                    workspaceForm.Visible = wItem.Visible;
                }
            }
        }
    }
}
