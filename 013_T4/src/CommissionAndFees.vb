' Commission and fee schedule codes: 0 for none, 1 for customer, 2 for member.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum CommissionAndFees
	None = 0
	Customer = 1
	Member = 2
End Enum
