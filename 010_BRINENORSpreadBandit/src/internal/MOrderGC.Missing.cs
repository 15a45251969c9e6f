using BRINENOR.CALRAREN.Event;
using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit.@internal {
	internal partial class MOrderGC {
		private unsafe void
		OnOrderFilled
		(
			object sender,
			OrderFilledEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.OrderFilled( tmp, sender, e );
			}
		}

		private unsafe void
		OnOrderRejected
		(
			object sender,
			OrderRejectedEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.OrderRejected( tmp, sender, e );
			}
		}
	}
}
