' CTI codes from -1 to 4; Unknown aliases 0 and ctiCustomer aliases BrokerCustomer, value 4.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum CTI
	None = -1
	Undefined = 0
	Member = 1
	Proprietary = 2
	BrokerMember = 3
	BrokerCustomer = 4
	Unknown = Undefined
	ctiCustomer = BrokerCustomer
End Enum
