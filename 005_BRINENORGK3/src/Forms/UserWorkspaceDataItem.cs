/*
 * Wraps a session UserWorkspace for display in a form, copying its name, ID and head revision ID
 * at construction so they stay fixed afterwards.
 */
namespace BRINENOR.GK3.Forms

{

	using System;



	using static JALVANEX.UserSession;



	public class UserWorkspaceDataItem

	{

		public UserWorkspaceDataItem(UserWorkspace workspace, Boolean isShared = false)

		{

			this.Name = workspace.name;

			this.WorkspaceID = workspace.workspaceID;

			this.RevisionID = workspace.headRevisionID;

			this.UserWorkspace = workspace;

			this.IsShared = isShared;

		}







		public String   Name         { get; private set; }



		public Int32    WorkspaceID  { get; private set; }



		public Int32    RevisionID   { get; private set; }



		public UserWorkspace UserWorkspace { get; private set; }







		/// <summary>
		/// Starts from the optional constructor argument, false by default, and stays writable.
		/// </summary>
		public Boolean IsShared { get; set; }

	}

}
