/*
 * Owns one native Price pointer and releases it through Module1.delete, either when op_Assign
 * stores a new pointer or when the handle is disposed. HasValue reports whether a pointer is held,
 * and Ref exposes it without handing over ownership, so callers must not free it themselves.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
	class NativePriceHandle : IDisposable
	{
		unsafe private Price* m_pObj;
		unsafe private void m_dtor_1()
		{
			global::Module1.delete(m_pObj);
			m_pObj = null;
		}
		
		[SpecialName]
		unsafe public NativePriceHandle op_Assign(Price* x)
		{
			global::Module1.delete(m_pObj);
			m_pObj = x;
			return this;
		}
		unsafe public bool HasValue
		{
			[return : MarshalAs(UnmanagedType.U1)]
			get
			{
				return m_pObj != (void*)null;
			}
		}
		unsafe public Price* Ref
		{
			get
			{
				return m_pObj;
			}
		}
		unsafe private void m_dtor_2()
		{
			global::Module1.delete(m_pObj);
			m_pObj = null;
		}

		[HandleProcessCorruptedStateExceptions]
		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool A_0)
		{
			if (A_0)
			{
				m_dtor_1();
				return;
			}
			m_dtor_2();
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
