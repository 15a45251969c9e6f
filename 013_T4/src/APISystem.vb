' API protocol kinds numbered 0 to 3; apiMaster is an alias of API, value 1.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum APISystem
	Unknown = 0
	API = 1
	APIPlus = 2
	FIX42 = 3
	apiMaster = API
End Enum
