using System.Runtime.CompilerServices;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
	partial class SpreadHandle
	{
		/// <summary>
		/// Frees the spread held so far and takes x.
		/// </summary>
		[SpecialName]
		unsafe public SpreadHandle op_Assign(Spread* x)
		{
			global::Module1.delete( m_pObj );
			m_pObj = x;
			return this;
		}
	}
}
