/*
 * Holds a native Spread pointer given to the constructor; Dispose, through either branch, and
 * m_ref_1 pass null to op_Assign to drop it. HasValue, Ref and the implicit conversion to Spread*
 * read the pointer without changing it, and the conversion dereferences the handle, so converting
 * a null handle throws NullReferenceException.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
	partial class SpreadHandle : IDisposable
	{
		unsafe private Spread* m_pObj;
		unsafe private void m_ref_1()
		{
			op_Assign((Spread*)null);
		}
		public unsafe SpreadHandle(Spread* m_pObj)
		{
			this.m_pObj = m_pObj;
		}
		
		unsafe public bool HasValue
		{
			[return : MarshalAs(UnmanagedType.U1)]
			get
			{
				return (void*)m_pObj != (void*)null;
			}
		}
		unsafe public Spread* Ref
		{
			get
			{
				return m_pObj;
			}
		}
		public static unsafe implicit operator Spread*(SpreadHandle this_)
		{
			return this_.m_pObj;
		}
		unsafe private void m_dtor_1()
		{
			op_Assign((Spread*)null);
		}

		[HandleProcessCorruptedStateExceptions]
		protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool A_0)
		{
			if (A_0)
			{
				op_Assign((Spread*)null);
				return;
			}
			op_Assign((Spread*)null);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
