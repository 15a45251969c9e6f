''' <summary>
''' Explicit values 0 to 11; new codes can take 12 upward without reaching Undetermined at 99.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum FIXRejectType As Integer
    TagInvalid = 0
    TagMissing = 1
    TagUndefinedForMessage = 2
    TagUndefined = 3
    TagNoValue = 4
    TagValueRange = 5
    TagValueFormat = 6
    Decryption = 7
    Signature = 8
    CompID = 9
    TimeAccuracy = 10
    MessageTypeInvalid = 11
    '99-undetermined (only used to map and work around errors on expected)
    Undetermined = 99
End Enum
