/*
 * Order event kinds as single-bit values, each a distinct power of two.
 */
namespace BRINENOR.SpreadBandit.@internal
{
	internal enum OrderEventSubscription
	{
		StatusUpdated = 1,
		Filled = 2,
		ActionRejected = 4,
		Rejected = 8,
		Deleted = 0x10,
		Submitted = 0x20,
		Updated = 0x40,
		PropertyChanged = 0x80
	}
}
