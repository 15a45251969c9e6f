' Account grouping modes numbered 0 to 2, with -1 marking an unknown mode.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum AccountMode
	Unknown = -1
	ByMarket = 0
	ByContract = 1
	ByAccount = 2
End Enum
