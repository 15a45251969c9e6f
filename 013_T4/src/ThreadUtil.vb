' Helpers for stopping worker threads and for logging unhandled exceptions through Trace.
' StopThread waits for a thread to finish within a timeout (10,000 ms by default), then aborts it,
' ignores any error and sets the caller's reference to Nothing. HookUnhandledExceptionHandlers
' subscribes to the AppDomain and Windows Forms exception events and sets CatchException mode, so
' UI-thread exceptions reach the ThreadException handler. That mode can only be set before the
' first window is created. The domain handler logs and then tears down the trace listeners, while
' the thread handler logs and only flushes.
Imports System.Threading
Imports System.Diagnostics

Public Class ThreadUtil
 Public Shared Sub StopThread(ByRef poThread As System.Threading.Thread)
  StopThread(poThread, 10000)
 End Sub
 Public Shared Sub StopThread(ByRef poThread As System.Threading.Thread, ByVal piTimeout As Integer)
  Try
   If Not poThread Is Nothing Then
    poThread.Join(piTimeout)
   End If
  Catch ex As Exception
  End Try
  ' Abort runs even after a successful Join. Errors from either call are swallowed, and the
  ' reference is cleared in every case.
  Try
   If Not poThread Is Nothing Then
    poThread.Abort()
   End If
  Catch ex As Exception
  End Try
  poThread = Nothing
 End Sub
 Public Shared Sub HookUnhandledExceptionHandlers()
  AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf DomainUnhandledExceptionHandler
  AddHandler System.Windows.Forms.Application.ThreadException, AddressOf ThreadUnhandledExceptionHandler
  System.Windows.Forms.Application.SetUnhandledExceptionMode(System.Windows.Forms.UnhandledExceptionMode.CatchException)
 End Sub
 <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()> _
 <System.Security.SecurityCritical()> _
 Public Shared Sub DomainUnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
  Dim sException As String = ""
  Try
   ' If the exception object is not an Exception, the cast fails and an empty message is logged.
   sException = CType(e.ExceptionObject, [Exception]).ToString
  Catch ex As Exception
  End Try
  Dim sStackTrace As String = ""
  Try
   sStackTrace = Environment.StackTrace
  Catch ex As Exception
  End Try
  Trace.WriteLine(String.Format("DomainUnhandledExceptionHandler Error: {0}{1}StackTrace: {2}", _
   sException, Environment.NewLine, sStackTrace), "TxtMsg")
  ' The listeners are disposed here because the process is normally about to end after an
  ' unhandled domain exception.
  ShutdownTrace()
 End Sub
 <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()> _
 <System.Security.SecurityCritical()> _
 Public Shared Sub ThreadUnhandledExceptionHandler(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
  Dim sException As String = ""
  Try
   sException = e.Exception.ToString
  Catch ex As Exception
  End Try
  Dim sStackTrace As String = ""
  Try
   sStackTrace = Environment.StackTrace
  Catch ex As Exception
  End Try
  Trace.WriteLine(String.Format("ThreadUnhandledExceptionHandler Error: {0}{1}StackTrace: {2}", _
   sException, Environment.NewLine, sStackTrace), "TxtMsg")
  ' Here the application keeps running, so the listeners are only flushed and not removed.
  Trace.Flush()
 End Sub
 Public Shared Sub ShutdownTrace()
  Thread.Sleep(1000)
  Try
   ' The loop walks backwards so that each RemoveAt leaves the indexes still to be visited
   ' unchanged. Later Trace calls reach no listener.
   For i As Integer = Trace.Listeners.Count - 1 To 0 Step -1
    Dim oTestListener As TraceListener = Trace.Listeners(i)
    Trace.Listeners.RemoveAt(i)
    oTestListener.Dispose()
   Next
  Catch e As Exception
  End Try
  Thread.Sleep(1000)
 End Sub
End Class
