/*
 * Wraps NumericUpDown so its up and down steps can be vetoed: each override raises an event with
 * fresh CancelEventArgs and steps only if no handler set Cancel.
 */
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Security;
using Message = System.Windows.Forms.Message;

namespace BRINENOR.GK3.Controls
{
	[
	ToolboxBitmap(typeof(System.Windows.Forms.NumericUpDown)),
	SuppressUnmanagedCodeSecurity()
	]
	public class NumericUpDownHooked : System.Windows.Forms.NumericUpDown
	{
		/// <summary>
		/// Empty default delegates let the overrides raise events without null checks.
		/// </summary>
		public event CancelEventHandler UpButtonClicked = delegate { };
		public event CancelEventHandler DownButtonClicked = delegate { };
		public override void DownButton()
		{
			CancelEventArgs e = new CancelEventArgs();
			DownButtonClicked(this, e);
			if(!e.Cancel)
			{
				base.DownButton();
			}
		}
		
		public override void UpButton()
		{
			CancelEventArgs e = new CancelEventArgs();
			UpButtonClicked(this, e);
			if(!e.Cancel)
			{
				base.UpButton();
			}
		}		
	}
}
