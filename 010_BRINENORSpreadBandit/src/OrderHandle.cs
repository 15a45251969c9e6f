using System;
using System.Runtime.CompilerServices;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
	/// <summary>
	/// Owns a native leg order; the order's events stop when it is replaced or disposed.
	/// </summary>
	class OrderHandle : IDisposable
	{
		unsafe private MOrder* m_pObj;

		public unsafe OrderHandle(MOrder* m_pObj)
		{
			this.m_pObj = m_pObj;
		}

		[SpecialName]
		unsafe public OrderHandle op_Assign(MOrder* x)
		{
			if( m_pObj != null ) {
				global::Module1.DestroyOrder( m_pObj );
				global::Module1.delete( m_pObj );
			}
			m_pObj = x;
			return this;
		}

		unsafe public void Dispose()
		{
			op_Assign( null );
		}
	}
}
