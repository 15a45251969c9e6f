''' <summary>
''' Integer enumerations for log message kinds, performance counter kinds and resource string
''' formats; trailing members of the last two reuse earlier members' values.
''' </summary>
Public Enum LogMessageType As Integer
    Send
    Receive
    Rename
End Enum

Public Enum PerformanceCtrType As Integer
    Count
    Rate
    RateMinute
    NumberOfItems32 = Count
    RateOfCountsPerSecond32 = Rate
    CounterDeltaPerSample = RateMinute
End Enum

Public Enum ResourceStringFormatType As Integer
    None
    Ellipsis
    Colon
    Parentheses
    PreserveAmpersand
    FWLabel = Colon
    FWEllipsis = Ellipsis
    Inline = None
    Command1 = None
End Enum
