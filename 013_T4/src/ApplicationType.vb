' Application kind codes: Manual is 0 and ATS is 1, with no aliases.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ApplicationType
	Manual = 0
	ATS = 1
End Enum
