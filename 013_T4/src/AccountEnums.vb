''' <summary>
''' Enumerations of account statement kinds and self-registration states, both numbered from 0.
''' </summary>
Public Enum StatementType As Integer
    Daily
    Monthly
    Yearly1099
    DailyMaster
    MonthlyMaster
    MonthlyBundle
End Enum

Public Enum SelfRegStatus
    Unknown
    Registered
    Reregistered
    FollowUpSent
    Deleted
    Extended
End Enum
