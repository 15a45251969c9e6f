' Shared trace category names, registry key paths for the live, simulation, test and mirror
' setups, and trace switches. The rest of the code checks goSwitchTrace levels such as TraceInfo
' and TraceWarning before it writes trace lines.
Imports System.Diagnostics
Imports System.Windows.Forms

Module modTrace

    Friend Const gcsCatagory As String = "API"
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsErrorCatagory As String = "Error"
    Friend Const gcsTimingCatagory As String = "Timing"

    Friend gcsRegLiveKeyPath As String = "Software\WELVANIX\T4"
    Friend gcsRegSimKeyPath As String = "Software\WELVANIX\T4Sim"
    Friend gcsRegTestKeyPath As String = "Software\WELVANIX\T4Test"
    Friend gcsRegMirrorKeyPath As String = "Software\WELVANIX\T4Mirror"

    ''' <summary>
    ''' TraceSwitch takes its level from the switch of the same name in the application's
    ''' diagnostics configuration. If none is set, tracing at this level is off.
    ''' </summary>
    Friend goSwitchTrace As System.Diagnostics.TraceSwitch = New System.Diagnostics.TraceSwitch("TraceLevelSwitch", "Trace data")
    Friend goSwitchTrace_Locks As System.Diagnostics.TraceSwitch = New System.Diagnostics.TraceSwitch("Locks_TraceLevelSwitch", "Trace data")
    Friend goSwitchTrace_Events As System.Diagnostics.TraceSwitch = New System.Diagnostics.TraceSwitch("Events_TraceLevelSwitch", "Trace data")

End Module
