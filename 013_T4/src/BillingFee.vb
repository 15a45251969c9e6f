' Billing fee categories 0 to 5; Unknown and bilDefault both alias Undefined, value 0.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum BillingFee
	Undefined = 0
	Customer = 1
	EquityMember = 2
	Firm106HJ = 3
	Lessee106FEmployee = 4
	CBOEMember = 5
	Unknown = Undefined
	bilDefault = Undefined
End Enum
