/*
 * Value-type wrapper around a raw MInstrument pointer, read through Ptr; the struct itself never
 * frees it.
 */
using System.Runtime.CompilerServices;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
	internal struct InstrumentPointer
	{
		private unsafe MInstrument* m_pObj;
		public unsafe InstrumentPointer(MInstrument* x)
		{
			m_pObj = x;
		}
		unsafe public MInstrument* Ptr
		{
			get
			{
				return m_pObj;
			}
		}
	}
}
