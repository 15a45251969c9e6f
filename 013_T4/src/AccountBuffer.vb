' Subscription levels numbered implicitly 0 to 2; None and Month1 alias the first two.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum AccountBuffer
	NoSubscription	'0
	Buffered		   '1
	All			   '2
	None = NoSubscription
	Month1 = Buffered
End Enum
