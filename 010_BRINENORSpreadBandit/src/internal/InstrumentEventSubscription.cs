/*
 * Instrument event kinds as bit values; Updated implicitly takes 2, so every member occupies a
 * distinct bit.
 */
namespace BRINENOR.SpreadBandit.@internal
{
	internal enum InstrumentEventSubscription
	{
		DepthUpdated = 1,
		Updated,
		OrderActionRejected = 4,
		OrderDeleted = 8,
		OrderFilled = 0x10,
		OrderStatusUpdated = 0x20,
		OrderRejected = 0x40,
		OrderSubmitted = 0x80,
		OrderUpdated = 0x100,
		OrderAdded = 0x200,
		PropertyChanged = 0x400,
		DiscoveryStateChanged = 0x800
	}
}
