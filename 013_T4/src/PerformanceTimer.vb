''' <summary>
''' Measures elapsed time with the high-resolution counter, read through kernel32's
''' QueryPerformanceCounter or through Stopwatch.GetTimestamp when that library or entry point
''' cannot be loaded. The shared constructor picks the source once and stores the counter frequency
''' in TicksPerSecond, and the instance constructors refuse to build a timer when that frequency is
''' zero. Start records one raw count. Stop reads a second count, keeps the difference (at least one
''' tick) and converts it to Decimal milliseconds, from which the microsecond, second and TimeSpan
''' properties are derived. These read zero until Stop has run, and calling Stop again measures from
''' the same start. For example, 2,500 ticks at 10,000,000 per second give 0.25 ms.
''' </summary>
Public Class PerformanceTimer
 Public Shared ReadOnly TicksPerSecond As Long
 Private Declare Function QueryPerformanceFrequency Lib "kernel32.dll" (ByRef frequency As Long) As Integer
 Private Declare Function QueryPerformanceCounter Lib "kernel32.dll" (ByRef tick As Long) As Integer
 ''' <summary>
 ''' True where kernel32 is missing (Mono); Stopwatch then reads the same high-resolution counter.
 ''' </summary>
 Private Shared ReadOnly mbManaged As Boolean
 Shared Sub New()
  Try
   QueryPerformanceFrequency(TicksPerSecond)
  Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
   mbManaged = True
   TicksPerSecond = Stopwatch.Frequency
  End Try
 End Sub
 Public Sub New()
  If TicksPerSecond = 0 Then Throw New InvalidOperationException("Computer does not support high resolution timing.")
 End Sub
 Public Sub New(ByVal pbAutoStart As Boolean)
  If TicksPerSecond = 0 Then Throw New InvalidOperationException("Computer does not support high resolution timing.")
  If pbAutoStart Then Start()
 End Sub
 Private _start, _stop As Long
 Private _ElapsedTicks As Long
 Private _ElapsedMilliseconds As Decimal
 Public ReadOnly Property StartTime() As Long
  Get
   Return _start
  End Get
 End Property
 Public ReadOnly Property ElapsedTicks() As Long
  Get
   Return _ElapsedTicks
  End Get
 End Property
 Public ReadOnly Property ElapsedMicroseconds() As Decimal
  Get
   Return _ElapsedMilliseconds * 1000
  End Get
 End Property
 Public ReadOnly Property ElapsedMilliseconds() As Decimal
  Get
   Return _ElapsedMilliseconds
  End Get
 End Property
 Public ReadOnly Property ElapsedSeconds() As Decimal
  Get
   Return _ElapsedMilliseconds / 1000
  End Get
 End Property
 Public ReadOnly Property ElapsedTimeSpan() As TimeSpan
  Get
   Dim ts As New TimeSpan(CLng(_ElapsedMilliseconds * TimeSpan.TicksPerMillisecond))
   Return ts
  End Get
 End Property

 Public Sub Start()
  If mbManaged Then _start = Stopwatch.GetTimestamp Else QueryPerformanceCounter(_start)
 End Sub
 Public Sub [Stop]()
  If mbManaged Then _stop = Stopwatch.GetTimestamp Else QueryPerformanceCounter(_stop)
  _ElapsedTicks = Math.Max(_stop - _start, 1)
  _ElapsedMilliseconds = (Convert.ToDecimal(_ElapsedTicks) / TicksPerSecond) * 1000
 End Sub
 Public Function StopSeconds() As Decimal
  [Stop]()
  Return ElapsedSeconds
 End Function
 Public Function StopMilliseconds() As Decimal
  [Stop]()
  Return _ElapsedMilliseconds
 End Function
 Public Function StopTicks() As Long
  [Stop]()
  Return _ElapsedTicks
 End Function
End Class
