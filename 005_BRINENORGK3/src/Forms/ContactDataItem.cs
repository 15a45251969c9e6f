/*
 * Wraps a session Contact for display in a form, copying its name and user ID once at
 * construction.
 */
namespace BRINENOR.GK3.Forms

{

	using System;



	using static JALVANEX.UserSession;



	public class ContactDataItem

	{

		public ContactDataItem(Contact contact)

		{

			this.Name = contact.name;

			this.UserID = contact.userID;

			this.Contact = contact;

		}





		public String     Name       { get; private set; }







		public Int32      UserID     { get; private set; }







		public Contact    Contact    { get; private set; }







		/// <summary>
		/// Only member settable after construction; defaults to false.
		/// </summary>
		public Boolean IsSharedWith { get; set; }

	}

}
