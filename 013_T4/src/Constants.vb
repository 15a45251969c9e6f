''' <summary>
''' Master/child and open/close flags; OpenClose's Unknown and None reuse Undefined's -1, so Open is
''' 0.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum MasterType
    Master
    Child
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OpenClose
    Undefined = -1
    Open
    Close
    Unknown = Undefined
    None = Undefined
End Enum
