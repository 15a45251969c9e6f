Imports System.Reflection

''' <summary>
''' Request progress states 0 to 3, with many aliases mapped onto these four values; Enum.Parse
''' accepts any alias, but ToString on a shared value may return any of its names.
''' </summary>
<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ChartDataRequestStatus
 Pending
 Processinng
 Complete
 Failed
 None = Pending
 Idle = Pending
 NotStarted = Pending
 Processing = Processinng
 Success = Complete
 CompletedSuccess = Complete
 Failure = Failed
End Enum 'ChartDataRequestStatus
