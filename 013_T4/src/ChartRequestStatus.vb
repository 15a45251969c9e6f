' Chart request outcomes 0 to 3; DataLimitExceeded and Failure alias ExceedsLimits and Failed.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ChartRequestStatus
 Success
 Failed
 ExceedsLimits
 NoPermission
 DataLimitExceeded = ExceedsLimits
 Failure = Failed
End Enum
