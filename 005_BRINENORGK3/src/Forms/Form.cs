/*
 * Base form that sets the application icon, starts centered on screen, registers itself with
 * Program.WindowManager when one exists, and can center itself on another form's screen across
 * threads.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3.Forms
{
	[SuppressUnmanagedCodeSecurity]
	internal class Form : System.Windows.Forms.Form
	{
		/// <summary>
		/// Settable link to this form's node in a linked list of forms.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public LinkedListNode<Form> ZOrderNode
		{
			get;
			set;
		}

		public Form()
		{
			this.Icon = Properties.Resources.mainIcon;
			if (Program.WindowManager != null)
			{
				Program.WindowManager.Add(this);
			}
			this.StartPosition = FormStartPosition.CenterScreen;
		}

		/// <summary>
		/// Exposes the protected CreateHandle so callers can make the window handle exist before
		/// the form is shown.
		/// </summary>
		public void CreateHandlePublic()
		{
			this.CreateHandle();
		}

		/// <summary>
		/// When screenForm belongs to another thread, its screen is read on that thread and
		/// centering is then queued on this form's thread; both steps use BeginInvoke, so the call
		/// returns before centering happens.
		/// </summary>
		public void CenterToScreenContainingAsync(Form screenForm)
		{
			if (!screenForm.InvokeRequired)
			{
				this.CenterToScreen(Screen.FromControl(screenForm));
				return;
			}
			screenForm.BeginInvoke(new Action(delegate
			{
				Screen screen = Screen.FromControl(screenForm);
				this.BeginInvoke(new Action(delegate
				{
					this.CenterToScreen(screen);
				}));
			}));
		}

		public void CenterToScreen(Screen screen)
		{
			Rectangle workingArea = screen.WorkingArea;
			// Centers within the working area; e.g. an area at (0,0) of 1920x1040 and an 800x600
			// form give location (560, 220).
			Point location = workingArea.Location + new Size(workingArea.Width / 2, workingArea.Height / 2) - new Size(base.Width / 2, base.Height / 2);
			// Off this form's thread, the move is queued with the location computed here.
			if (base.InvokeRequired)
			{
				Action<Point> setLocation = delegate(Point pt)
				{
					this.Location = pt;
				};
				base.BeginInvoke(setLocation, new object[]
				{
					location
				});
				return;
			}
			base.Location = location;
		}
	}
}
