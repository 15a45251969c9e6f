Imports System.Reflection

''' <summary>
''' Book depth as level counts: 0 undefined, 1 best only, 10 normal, 255 all.
''' </summary>
<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum DepthLevels
 Undefined = 0
 BestOnly = 1
 Normal = 10
 [All] = Byte.MaxValue
 OneLevel = BestOnly
 NineLevel = Normal
 Auto = Normal
End Enum
