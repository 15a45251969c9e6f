' Contract kinds coded -1 to 9. Aliases such as Spread, PKG, Unset and OptionChain share existing
' values, and MarginFX and ProRata share OptionCall's value 2, so a stored 2 cannot tell these
' apart.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ContractType
	Any = -1
	Unknown = 0
	'subclasses
	[Option] = 1
	OptionCall = 2
	OptionPut = 3
	Stock = 4
	Future = 5
	Index = 6
	Synthetic = 7
	BinaryOption = 8
	UDS = 9
	Unset = Any
	OptionChain = [Option]
	[Call] = OptionCall
	Put = OptionPut
	CallOption = OptionCall
	MarginFX = OptionCall
	ProRata = OptionCall
	Spread = Synthetic
	PKG = UDS
End Enum 'ContractType
