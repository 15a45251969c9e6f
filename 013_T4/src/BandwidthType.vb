' Bandwidth modes; High is an alias of Normal, so both carry value 0.
Imports System.Reflection

<ObfuscationAttribute(Feature:="renaming", Exclude:=True)> _
Public Enum BandwidthType
	Normal = 0 ' standard API 
	Reduced = 1 ' API+
	High = Normal
End Enum
