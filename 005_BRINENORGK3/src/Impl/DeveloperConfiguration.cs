#if GK_DEV



namespace BRINENOR.GK3.Impl

{
	using System;


	using System.IO.IsolatedStorage;



	using System.Runtime.Serialization.Formatters.Binary;



	using log4net;



	using BRINENOR.GK3.Framework;



	[Serializable]

	public class DeveloperConfiguration

	{

		public DeveloperConfiguration_JALVANEX JALVANEX;









		public DeveloperConfiguration()

		{

			// Empty.

		}

	}

}



#endif
