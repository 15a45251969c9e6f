' Server environment codes 0 to 4; SIM and GF2 are aliases of Simulator and Unknown.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum APIServerType
	Unknown = 0
	Live = 1
	Simulator = 2
	Test = 3
	Mirror = 4
	SIM = Simulator
	GF2 = Unknown
End Enum
