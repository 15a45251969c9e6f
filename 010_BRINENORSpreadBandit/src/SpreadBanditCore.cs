/*
 * Holds a pointer to a native core object and releases it through two Module1 calls on disposal,
 * then nulls the pointer so later disposal skips the release.
 */
using System;
using BRINENOR.CALRAREN;

namespace BRINENOR.SpreadBandit
{
	public sealed partial class SpreadBanditCore : IDisposable
	{
		private ILog _globalLog;
		private ILog _spreadBanditLog;
		private unsafe Native.SpreadBanditCore* _nativeCore;

		// Methods
		private void DeleteSBC()
		{
			DeleteSBCInner();
		}
		/// <summary>
		/// Returns the raw pointer, which is null after disposal.
		/// </summary>
		internal unsafe Native.SpreadBanditCore* NativeCore
		{
			get
			{
				return _nativeCore;
			}
		}
		private unsafe void DeleteSBCInner()
		{
			Native.SpreadBanditCore* a = _nativeCore;
			if (a != null)
			{
				Module1.ddq(a);
				Module1.delete((void*)a);
			}
			_nativeCore = null;
		}

		[System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected void Dispose(bool disposing)
		{
			// Both branches release the core the same way.
			if (disposing)
			{
				DeleteSBCInner();
				return;
			}
			DeleteSBCInner();
		}
		/// <summary>
		/// Public implementation of Dispose pattern callable by consumers.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			// The core is already released here, so the runtime need not finalize this object.
			GC.SuppressFinalize(this);
		}
	}
}
