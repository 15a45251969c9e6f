Imports System.Reflection

''' <summary>
''' Values are explicit, so order does not matter. Unknown 0 is the value of an unset field and
''' is distinct from OK 2.
''' </summary>
<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum AccountStatus
	Unknown = 0             ' status not defined
	Blocked = 1             ' new orders and modifications are blocked, but cancels are allowed
	OK = 2                  ' all transactions are allowed (but licensing not exceeded, cluster functioning correctly, etc.)
	Unrestricted = 3        ' all transactions AND outstanding delayed cancels accepted
	Deleted = 4             ' deleted (no new orders, etc. allowed)
	Disabled = 5            ' portfolio disabled (users can no longer log in, all outstanding holds cancelled)
	OutsideActiveTime = 6   ' portfolio "resting" until start time is reached (status set during DateTimeActive)
	NotAccessible = 7       ' portfolio is inaccessible
	NotConnected = NotAccessible
End Enum
