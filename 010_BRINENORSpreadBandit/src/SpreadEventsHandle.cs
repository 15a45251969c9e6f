/*
 * Owns a native SpreadInstrumentNativeEvents pointer taken in the constructor and releases it
 * whenever op_Assign replaces it or Dispose sets it to null. HasValue, Ref and the implicit
 * conversion expose the raw pointer without giving up ownership.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
	class SpreadEventsHandle : IDisposable
	{
		unsafe private SpreadInstrumentNativeEvents* m_pObj;
		unsafe private void m_ref_1()
		{
			op_Assign((SpreadInstrumentNativeEvents*)(null));
		}
		public unsafe SpreadEventsHandle(SpreadInstrumentNativeEvents* m_pObj)
		{
			this.m_pObj = m_pObj;
		}
		[SpecialName]
		unsafe public SpreadEventsHandle op_Assign(SpreadInstrumentNativeEvents* x)
		{
			SpreadInstrumentNativeEvents* m_pobj;
			// Only a non-null old pointer goes to Module1.dji and then Module1.delete, so
			// assigning into an empty handle just stores x.
			if ((m_pobj = m_pObj) != null)
			{
				global::Module1.dji(m_pobj);
				global::Module1.delete(m_pobj);
			}
			m_pObj = x;
			return this;
		}
		unsafe public bool HasValue
		{
			[return : MarshalAs(UnmanagedType.U1)]
			get
			{
				return (void*)m_pObj != (void*)null;
			}
		}
		unsafe public SpreadInstrumentNativeEvents* Ref
		{
			get
			{
				return m_pObj;
			}
		}
		public static unsafe implicit operator SpreadInstrumentNativeEvents*(SpreadEventsHandle this_)
		{
			return this_.m_pObj;
		}
		unsafe private void m_dtor_1()
		{
			op_Assign((SpreadInstrumentNativeEvents*)(null));
		}

		[HandleProcessCorruptedStateExceptions]
		protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool A_0)
		{
			// Both branches release the same way, so disposal clears the pointer whichever path
			// calls it.
			if (A_0)
			{
				op_Assign((SpreadInstrumentNativeEvents*)(null));
				return;
			}
			op_Assign((SpreadInstrumentNativeEvents*)(null));
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
