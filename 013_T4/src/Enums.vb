Public Enum LogMessageType As Integer
    Send
    Receive
    Rename
End Enum

''' <summary>
''' Values are implicit from 0, so inserting a member renumbers those after it.
''' </summary>
Public Enum PerformanceCtrType As Integer
    Count
    Rate
    RateMinute
End Enum

Public Enum ResourceStringFormatType As Integer
    None
    Ellipsis
    Colon
    Parentheses
    PreserveAmpersand
End Enum
