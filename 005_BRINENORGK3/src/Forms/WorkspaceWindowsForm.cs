/*
 * Shows two lists of workspace windows affected by a screen configuration change (partially and
 * heavily affected), and the user handles each one by restoring it, moving it under the cursor or
 * deleting it. Every action removes the handled items from their list. The form refuses to close
 * while any item remains and closes itself through CloseWindowIfYouWantTo once both lists are
 * empty. Hovering a row shows a translucent overlay over that item's Bounds; _overlay and
 * _hoveredModel carry this state between mouse events.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using BrightIdeasSoftware;

// ReSharper disable LocalizableElement

namespace BRINENOR.GK3.Forms
{
	[System.Security.SuppressUnmanagedCodeSecurity]
	internal partial class WorkspaceWindowsForm : Form
	{
		/// <summary>
		/// A visible window composited on top of the application windows.
		/// Used for visualizing window the location of windows.
		/// </summary>
		private class OverlayForm : Form
		{
			protected override CreateParams CreateParams
			{
				get
				{
					var createParams = base.CreateParams;
					// A layered window with WS_EX_TRANSPARENT lets mouse input pass through the
					// overlay to the window beneath, and WS_EX_TOPMOST keeps it above the
					// application windows.
					createParams.ExStyle |= (int) ExtendedWindowStyles.WS_EX_LAYERED | (int) ExtendedWindowStyles.WS_EX_TRANSPARENT | (int) ExtendedWindowStyles.WS_EX_TOPMOST;
					return createParams;
				}
			}

			protected override bool ShowWithoutActivation
			{
				// Returning true lets Show display the overlay without taking focus away from this
				// dialog.
				get { return true; }
			}

			public OverlayForm()
			{
				Opacity = 0.5;
				FormBorderStyle = FormBorderStyle.None;
				ShowInTaskbar = false;
				StartPosition = FormStartPosition.Manual;
				BackColor = Color.CornflowerBlue;
				ControlBox = false;
				MaximizeBox = false;
				MinimizeBox = false;
				Text = "";
				TopLevel = true;
				AutoScaleMode = AutoScaleMode.None;
			}
		}

		/// <summary>
		/// A form that is composited to highlight the bounds of the hovered item.
		/// </summary>
		private Form _overlay;
		/// <summary>
		/// Holds the row object currently highlighted, or null. MouseMove compares it by reference
		/// so the overlay only changes when the hovered row changes.
		/// </summary>
		private object _hoveredModel;


		public WorkspaceWindowsForm(IEnumerable<WorkspaceForm.WItem> partiallyAffectedWindowList, IEnumerable<WorkspaceForm.WItem> heavilyAffectedWindowList)
		{
			InitializeComponent();
			// The handlers ignore their arguments, so calling them with nulls sets the button
			// states for an empty selection before the lists are filled.
			objectListView1_SelectionChanged(null, null);
			objectListView2_SelectionChanged( null, null);
			objectListView1.Objects = partiallyAffectedWindowList;
			objectListView2.Objects = heavilyAffectedWindowList;
		}


		protected override void OnFormClosing(FormClosingEventArgs e)
		{
			base.OnFormClosing(e);
			// Close only if both lists are empty.
			if (objectListView1.GetItemCount() + objectListView2.GetItemCount() == 0)
				return;
			// Together with SC_CLOSE being disabled in Shown, this keeps the dialog open until
			// every listed window is handled.
			e.Cancel = true;
		}


		/// <summary>
		/// Show the overlay over the given window item and remember it as the hovered model.
		/// </summary>
		private void ShowOverlay(WorkspaceForm.WItem wItem)
		{
			_hoveredModel = wItem;
			// One overlay is created on first hover and reused; it is hidden rather than disposed.
			if (_overlay == null)
				_overlay = new OverlayForm {Owner = this};
			_overlay.Bounds = wItem.Bounds;
			_overlay.Show();
		}


		private void HideOverlay()
		{
			if (_overlay != null)
				_overlay.Visible = false;
			_hoveredModel = null;
		}


		private void btnShowSelected1_Click(object sender, EventArgs e)
		{
			// The query is deferred, so it is evaluated twice: once in the loop and once for the
			// removal list. Both reads happen before RemoveObjects changes the selection.
			var selected = objectListView1.SelectedObjects.Cast<WorkspaceForm.WItem>().Reverse();
			foreach (var wItem in selected)
				WorkspaceForm.WItem.Load(wItem);
			objectListView1.RemoveObjects(new List<WorkspaceForm.WItem>(selected).ToICollection());
			CloseWindowIfYouWantTo();
		}



		private void btnMoveSelected1_Click(object sender, EventArgs e)
		{
			BeginMoveWindow(objectListView1);
			CloseWindowIfYouWantTo();
		}


		private void objectListView_MouseLeave(object sender, EventArgs e)
		{
			HideOverlay();
		}


		private void objectListView_MouseMove(object sender, MouseEventArgs e)
		{
			// GetItemAt returns null over empty list space, so model is null and the overlay
			// hides.
			var item = (OLVListItem) ((ObjectListView) sender).GetItemAt(e.X, e.Y);
			var model = item != null ? item.RowObject : null;
			if (_hoveredModel == model)
				return; //no change necessary.
			if (model == null)
				HideOverlay();
			else
				ShowOverlay((WorkspaceForm.WItem)model);
		}


		private void objectListView1_SelectionChanged(object sender, EventArgs e)
		{
			var selectionCount = objectListView1.SelectedItems.Count;
			var enabled = selectionCount > 0;
			var singleSelection = selectionCount == 1;
			btnShowSelected1.Enabled = enabled;
			// Moving places a single window under the cursor, so it needs exactly one selected
			// item, while show and delete accept any number.
			btnMoveSelected1.Enabled = singleSelection;
			btnDeleteSelected1.Enabled = enabled;
		}


		private void btnMoveSelected2_Click(object sender, EventArgs e)
		{
			BeginMoveWindow(objectListView2);
		}



		private void objectListView2_SelectionChanged(object sender, EventArgs e)
		{
			var selectionCount = objectListView2.SelectedItems.Count;
			var enabled = selectionCount > 0;
			var singleSelection = selectionCount == 1;
			btnMoveSelected2.Enabled = singleSelection;
			btnDeleteSelected2.Enabled = enabled;
		}



		private void BeginMoveWindow(ObjectListView target)
		{
			var wItem = (WorkspaceForm.WItem)target.SelectedObject;
			if (wItem == null)
				return;
			// The item is removed first so the count check at the end already excludes it.
			target.RemoveObject(wItem);
			wItem.WindowState = FormWindowState.Normal;
			wItem.Visible = false;
			var wForm = WorkspaceForm.WItem.Load(wItem);
			var clientSize = wForm.ClientSize;
			var topOffset = (wForm.Width - clientSize.Width) / 2;
			// The offset centres the window horizontally on the cursor and puts the cursor partway
			// down the non-client area above the client region. For example, Width 400, client
			// width 384, Height 300 and client height 262 give topOffset 8 and offset (-200, -15),
			// so a cursor at (500,500) places the window at (300,485).
			var offset = Size.Subtract(Size.Empty, new Size(wForm.Width / 2, (wForm.Height - clientSize.Height - topOffset) / 2));
			var cursorPosition = Cursor.Position;
			wForm.Location = Point.Add(cursorPosition, offset);
			wForm.Visible = true;
			Cursor.Position = cursorPosition;

			//click on window to snap it to its current location.
			NativeMethods.mouse_event(NativeMethods.MOUSEEVENTF.LEFTDOWN, 0, 0, 0, new IntPtr(0));
			CloseWindowIfYouWantTo();
		}


		private void WorkspaceWindowsForm_Shown(object sender, EventArgs e)
		{
			// Disabling the system menu's close item matches the OnFormClosing cancel.
			User32.Flash(this, 2);
			User32.GetSystemMenu(this).DisableItem(User32.MenuItem.SC_CLOSE);
		}


		private void btnDeleteSelected1_Click(object sender, EventArgs e)
		{
			// Here the items are only removed from the list, whereas the heavily affected delete
			// calls Destroy on each one first.
			objectListView1.RemoveObjects(objectListView1.SelectedObjects);
			CloseWindowIfYouWantTo();
		}


		private void btnDeleteSelected2_Click(object sender, EventArgs e)
		{
			var selected = objectListView2.SelectedObjects.Cast<WorkspaceForm.WItem>();
			foreach (var wItem in selected)
				wItem.Destroy();
			objectListView2.RemoveObjects(objectListView2.SelectedObjects);
			CloseWindowIfYouWantTo();
		}


		private void CloseWindowIfYouWantTo()
		{
			if (objectListView1.GetItemCount() + objectListView2.GetItemCount() == 0)
				Close();
		}



		private void objectListView1_ItemDrag(object sender, ItemDragEventArgs e)
		{
			if (objectListView1.SelectedObject == null)
				return;
			// ItemDrag fires while the button is held, so a synthetic release ends the list's drag
			// before BeginMoveWindow sends its own press.
			NativeMethods.mouse_event(NativeMethods.MOUSEEVENTF.LEFTUP, 0, 0, 0, new IntPtr(0));
			BeginMoveWindow(objectListView1);
		}



		private void objectListView2_ItemDrag(object sender, ItemDragEventArgs e)
		{
			if (objectListView2.SelectedObject == null)
				return;
			NativeMethods.mouse_event(NativeMethods.MOUSEEVENTF.LEFTUP, 0, 0, 0, new IntPtr(0));
			BeginMoveWindow(objectListView2);
		}
	}
}
