Imports System.IO
Imports System.Threading
Imports DALLEDEX
Imports DALLEDEX.TraceListener

Namespace T4.TraceListener
    ''' <summary>
    ''' A trace listener that queues each message and, once a second and on Flush, writes the batch
    ''' to the trace file (Saving) and streams it to the trace server (Streaming). The file is named
    ''' from the configured path and the process name, a new file starts once MaxFileSize is
    ''' reached, files older than KeepDays are deleted, and nothing is saved while the disk has
    ''' less than MinFreeDiskSpace MB free.
    ''' </summary>
    Public Class T4TraceListener
        Inherits System.Diagnostics.TraceListener

        Private ReadOnly moConfig As TraceConfiguration
        Private ReadOnly msPathFile As String = ""
        Private ReadOnly moQueue As New LockFreeQueue
        Private ReadOnly moWriteLock As New Object
        Private moTimer As Timer
        Private moFile As TraceFile
        Private moConnection As TraceConnection
        Private mlSequence As Long

        ''' <summary>Uses the settings read by TraceConfigurationSectionHandler; with none, it
        ''' does nothing.</summary>
        Public Sub New()
            Me.New(TraceConfigurationSectionHandler.Configuration)
        End Sub

        ''' <summary>Init data as a configuration file gives it: "path,MaxFileSize[,Timing]".</summary>
        Public Sub New(ByVal initializeData As String)
            Me.New(New TraceConfiguration(initializeData))
        End Sub

        Private Sub New(ByVal poConfig As TraceConfiguration)
            moConfig = poConfig
            If moConfig Is Nothing Then Return
            msPathFile = moConfig.Path & Process.GetCurrentProcess().ProcessName
            If moConfig.Saving Then
                Try
                    Dim lsFolder As String = Path.GetDirectoryName(Path.GetFullPath(msPathFile))
                    Directory.CreateDirectory(lsFolder)
                    DeleteOldFiles(lsFolder)
                Catch ex As Exception
                End Try
            End If
            If moConfig.Streaming AndAlso moConfig.HostAddress <> "" Then
                moConnection = New TraceConnection(msPathFile, moConfig.Instance, moConfig)
            End If
            moTimer = New Timer(AddressOf OnTimer, Nothing, 1000, 1000)
        End Sub

        Public Overrides Sub Write(ByVal message As String)
            Add(message, "")
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
            Add(message, "")
        End Sub

        Public Overrides Sub Write(ByVal message As String, ByVal category As String)
            Add(message, category)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
            Add(message, category)
        End Sub

        Private Sub Add(ByVal psMessage As String, ByVal psCategory As String)
            If moConfig Is Nothing Then Return
            Dim loMsg As New MsgTraceMessage
            loMsg.Time = Now
            loMsg.Thread = If(Thread.CurrentThread.Name, Thread.CurrentThread.ManagedThreadId.ToString())
            loMsg.Category = If(psCategory, "")
            loMsg.Message = If(psMessage, "")
            loMsg.Sequence = Interlocked.Increment(mlSequence)
            moQueue.Enqueue(loMsg)
        End Sub

        Private Sub OnTimer(ByVal state As Object)
            Flush()
        End Sub

        ''' <summary>Writes what is queued.</summary>
        Public Overrides Sub Flush()
            SyncLock moWriteLock
                Dim loBatch As ICollection = moQueue.DequeueAll()
                If loBatch Is Nothing OrElse loBatch.Count = 0 Then Return
                If moConfig.Saving AndAlso HasFreeDiskSpace() Then
                    If moFile IsNot Nothing AndAlso moFile.FileSize >= moConfig.MaxFileSize Then
                        moFile.Dispose()
                        moFile = Nothing
                        DeleteOldFiles(Path.GetDirectoryName(Path.GetFullPath(msPathFile)))
                    End If
                    If moFile Is Nothing Then moFile = New TraceFile(msPathFile, moConfig.Instance, False)
                    moFile.WriteLine(loBatch)
                End If
                If moConnection IsNot Nothing Then moConnection.WriteLine(loBatch)
            End SyncLock
        End Sub

        Private Function HasFreeDiskSpace() As Boolean
            Try
                Dim loDrive As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(msPathFile)))
                Return loDrive.AvailableFreeSpace >= moConfig.MinFreeDiskSpace * 1024L * 1024L
            Catch ex As Exception
                Return True
            End Try
        End Function

        Private Sub DeleteOldFiles(ByVal psFolder As String)
            Try
                Dim lsPrefix As String = Path.GetFileName(msPathFile) & "_"
                For Each lsFile As String In Directory.GetFiles(psFolder, lsPrefix & "*.T4Trace*Log")
                    If File.GetLastWriteTime(lsFile) < Now.AddDays(-moConfig.KeepDays) Then File.Delete(lsFile)
                Next
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Sub Close()
            Dispose()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso moConfig IsNot Nothing Then
                If moTimer IsNot Nothing Then
                    moTimer.Dispose()
                    moTimer = Nothing
                End If
                Flush()
                SyncLock moWriteLock
                    If moFile IsNot Nothing Then
                        moFile.Dispose()
                        moFile = Nothing
                    End If
                    If moConnection IsNot Nothing Then
                        moConnection.Dispose()
                        moConnection = Nothing
                    End If
                End SyncLock
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
