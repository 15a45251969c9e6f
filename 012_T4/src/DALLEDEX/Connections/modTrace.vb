Namespace DALLEDEX.Connections

  ''' <summary>
  ''' The category constants are passed as the category argument of Trace.WriteLine, and the level
  ''' of goSwitchTrace decides which messages get written.
  ''' </summary>
  Module modTrace

    '  Catagories 

    ' Tracing categories.  Invokes various print statements depending on which severity levels are invoked (i.e. catagories)
    Friend Const gcsCatagory As String = "Connection"

    ' Define various catagories you can control to improve debug output
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsErrorCatagory As String = "Error"    ' So we can add code to handle error in debug and ship mode
    Friend Const gcsTimingCatagory As String = "Timing"
    Friend Const gcsEMailCatagory As String = "EMail"

    ' Switches
    Friend goSwitchTrace As TraceSwitch = New TraceSwitch("TraceLevelSwitch", "Trace data")

  End Module

End Namespace
