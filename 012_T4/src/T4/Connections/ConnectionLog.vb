' Writes per-connection message traces to files with the .T4ConnectionLog extension under a Trace
' directory. Callers enqueue items through LogMessage or Rename, and the queue created in
' Construct hands them back in batches to OnMessages on its own thread. There each item is either
' applied as a rename or filtered by LogType before WriteItem is called. File state (stream,
' current filename, size counter) is touched only from OnMessages and from Close and Dispose.
' Dispose stops the queue first and then closes the file.
Imports System.IO
Imports T4.Messages
Imports System.Text
Imports T4.Connections.ConnectionSvrConfiguration
Imports System.Configuration

Namespace T4.Connections
    Partial Public Class ConnectionLog
        Implements IDisposable

        ''' <summary>
        ''' Snapshot of one queued request; a rename reuses this shape with a Nothing message and
        ''' the new name carried as ASCII bytes in Data.
        ''' </summary>
        Private Class LogItem
            Public Sub New(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData As Byte())
                Me.Message = poMessage
                Me.Type = penType
                Me.Data = pbData
            End Sub
            Public ReadOnly Message As Message
            Public ReadOnly Type As LogMessageType
            Public ReadOnly Data As Byte()
            ''' <summary>
            ''' Captured in UTC when the item is built, so the recorded time is the enqueue time
            ''' rather than the moment the queue thread handles it.
            ''' </summary>
            Public ReadOnly Time As DateTime = DateTime.UtcNow
        End Class

        Private moFileStream As FileStream

        ' These should never change so they do not need to be protected
        Private msPath As String = ""
        ''' <summary>
        ''' Byte limit, derived in Construct as the configured megabyte count times 1,000,000, so a
        ''' setting of 5 gives 5,000,000.
        ''' </summary>
        Private mlMaxFileSize As Long
        Private mbLogOrders As Boolean, mbLogDepth As Boolean, mbLogAccounts As Boolean, mbLogMisc As Boolean

        ' Real Variables
        Private mlFileSize As Long
        Private msName As String = ""
        Private msGUID As String = ""
        ''' <summary>
        ''' Stays empty until a stream has been opened; RenameImp uses that to decide whether there
        ''' is a file to move.
        ''' </summary>
        Private msFilename As String = ""
        Private mbServer As Boolean
        Private mlLastTicks As Long = 0

        ' Queue
        Private moQueue As EventQueue

        ''' <summary>
        ''' Configured constructor: each category flag comes from the server configuration, and the
        ''' ConnectionLog app setting of -1 forces every flag on.
        ''' </summary>
        Public Sub New(ByVal poConfig As ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean)
            msGUID = psGUID
            msName = psName
            ' A ConnectionLog setting of -1 logs everything
            mbLogOrders = CBool(poConfig("LogOrders")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbLogAccounts = CBool(poConfig("LogAccounts")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbLogDepth = CBool(poConfig("LogDepth")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbLogMisc = CBool(poConfig("LogMisc")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbServer = pbServer
            ' path
            Dim lsPath As String = poConfig("LogPath")
            ' A non-empty DataPath app setting replaces LogPath entirely; any error here is
            ' swallowed and the configured LogPath is kept.
            Try
                Dim lsDataPath As String = ConfigurationManager.AppSettings("DataPath")
                If lsDataPath <> "" Then
                    ' The special-folder tokens are expanded without a trailing backslash so that
                    ' the separator added below is not doubled.
                    lsDataPath = lsDataPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                    lsDataPath = lsDataPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                    Dim lsTemp As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                    lsDataPath = lsDataPath.Replace("%ServerType%", lsTemp)
                    ' Transmission Path
                    lsPath = lsDataPath.TrimEnd("\"c) & "\" & "Trace\"
                End If
            Catch ex As Exception

            End Try
            ' Files older than seven days in the resolved directory are purged at startup.
            Construct(lsPath, Convert.ToInt64(poConfig("LogMaxFileSize")))
            DeleteOldFiles(7)
        End Sub
        Public Sub New(ByVal psName As String, ByVal psLogPath As String)
            ' Shortcut that logs orders, accounts and misc but not depth, uses a 5 MB limit and
            ' deletes no old files.
            Me.New(psName, psLogPath, True, True, False, True)
        End Sub
        Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean,
                       ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean,
                       ByVal pbLogMisc As Boolean, Optional ByVal plLogMaxFileSize As Long = 5,
                       Optional ByVal piDeleteDaysOldFiles As Integer = -1)
            msGUID = ""
            msName = psName
            ' A ConnectionLog setting of -1 logs everything
            mbLogOrders = pbLogOrders OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbLogAccounts = pbLogAccounts OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbLogDepth = pbLogDepth OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbLogMisc = pbLogMisc OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
            mbServer = False
            Construct(psLogPath, plLogMaxFileSize)
            DeleteOldFiles(piDeleteDaysOldFiles)
        End Sub
        ''' <summary>
        ''' A path without ":\" is taken as relative. With startup path C:\App\bin\ and psLogPath
        ''' "Logs", the trailing slash goes, then "bin", then the slash again, giving
        ''' C:\App\Trace\Logs\. An absolute path is used as given, with a backslash appended if
        ''' missing.
        ''' </summary>
        Private Sub Construct(ByVal psLogPath As String, ByVal plLogMaxFileSize As Long)
            Try
                If InStr(psLogPath, ":\") = 0 Then
                    ' Where is the data file
                    Dim lsAppPath As String = System.Windows.Forms.Application.StartupPath
                    If Right(lsAppPath, 1) = "\" Then lsAppPath = Left(lsAppPath, Len(lsAppPath) - 1)
                    If UCase(Right(lsAppPath, 3)) = "BIN" Then lsAppPath = Left(lsAppPath, Len(lsAppPath) - 3)
                    If Right(lsAppPath, 1) = "\" Then lsAppPath = Left(lsAppPath, Len(lsAppPath) - 1)
                    ' Transmission Path
                    msPath = lsAppPath & "\" & "Trace\"
                    ' Where are transmissions stored
                    If Trim(psLogPath) <> "" Then msPath = msPath & psLogPath & "\"
                Else
                    ' Transmission path absolute
                    msPath = psLogPath
                    If Right(msPath, 1) <> "\" Then msPath = msPath & "\"
                End If
            Catch ex As Exception
            End Try
            ' Create the Directory
            Try
                ' CreateDirectory succeeds if the directory already exists, so repeated
                ' construction is harmless; failures are ignored and surface later when NewStream
                ' cannot open the file.
                Directory.CreateDirectory(msPath)
            Catch ex As Exception
            End Try

            ' Log File configuration
            mlMaxFileSize = plLogMaxFileSize * 1000000
            ' OnMessages is handed to the queue as its batch handler, so all file work runs on the
            ' queue's thread instead of the callers'.
            moQueue = New EventQueueLockFreeThread(AddressOf OnMessages)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                ' Close the queue
                If Not moQueue Is Nothing Then
                    ' The queue is shut down before Close so that the queue thread has finished
                    ' using the stream before it is closed.
                    moQueue.JoinAndDispose()
                    moQueue = Nothing
                End If
                ' Close the file stream
                Close()
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Zero or negative days disables deletion, so the default of -1 in the explicit
        ''' constructor keeps every file. Only names matching the log extension are considered, and
        ''' they are compared by last write time.
        ''' </summary>
        Private Sub DeleteOldFiles(ByVal piDeleteDaysOldFiles As Integer)
            ' Delete Old files
            If piDeleteDaysOldFiles > 0 Then
                ' Delete old trace files
                Try
                    Dim lsmask As String = "*.T4ConnectionLog*"
                    Dim laFiles() As String = Directory.GetFiles(msPath, lsmask)
                    For Each lsFilename As String In laFiles
                        If Now.Subtract(New TimeSpan(piDeleteDaysOldFiles, 0, 0, 0)) > File.GetLastWriteTime(lsFilename) Then File.Delete(lsFilename)
                    Next lsFilename
                Catch ex As Exception
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Flushes and closes any current file, then opens a new one in append mode with read
        ''' sharing so other processes can view it while it is written. The size counter restarts at
        ''' zero.
        ''' </summary>
        Private Sub NewStream()
            ' Open a new stream
            Try
                ' Close current stream
                If Not moFileStream Is Nothing Then
                    moFileStream.Flush()
                    moFileStream.Close()
                End If
                ' Determine the filename and open a new stream.
                msFilename = GetFileName()
                moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
                ' File Size
                mlFileSize = 0
            Catch ex As Exception
                Trace.WriteLine("ConnectionLog::NewStream Error: " & ex.ToString, "Error")
            End Try
        End Sub
        ''' <summary>
        ''' Once Dispose has cleared the queue, calls are dropped without error.
        ''' </summary>
        Public Sub LogMessage(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData() As Byte)
            If Not moQueue Is Nothing Then
                Dim loItem As New LogItem(poMessage, penType, pbData)
                moQueue.Enqueue(loItem)
            End If
        End Sub
        ''' <summary>
        ''' Items are processed in queue order, so a rename applies only to messages enqueued after
        ''' it.
        ''' </summary>
        Private Sub OnMessages(ByVal poMsgs As ICollection)
            For Each loItem As LogItem In poMsgs
                If loItem.Type = LogMessageType.Rename Then
                    ' Rename the file
                    RenameImp(loItem)
                ElseIf LogType(loItem.Message) Then
                    WriteItem(loItem)
                End If
            Next loItem
        End Sub
        ''' <summary>
        ''' Returns False for connection status and heartbeat messages, for System messages other
        ''' than compressed or array, and on any exception, because those paths end without a
        ''' Return. A compressed message is judged by its inner message, and an array is logged if
        ''' any member is.
        ''' </summary>
        Private Function LogType(ByVal poMessage As Message) As Boolean
            Try
                Select Case poMessage.MessageType
                    Case MessageType.ConnectionStatus, MessageType.Heartbeat
                    Case Else
                        Select Case poMessage.MessageCategory
                            Case MessageCategory.AccountData
                                Return mbLogAccounts
                            Case MessageCategory.OrderData
                                Return mbLogOrders
                            Case MessageCategory.DepthData
                                Return mbLogDepth
                            Case MessageCategory.System
                                Select Case poMessage.MessageType
                                    Case MessageType.Compressed
                                        Return LogType(CType(poMessage, MsgCompressed).Message)
                                    Case MessageType.Array
                                        For Each loMessage As Message In CType(poMessage, MessageArray)
                                            If LogType(loMessage) Then Return True
                                        Next loMessage
                                    Case Else
                                End Select
                            Case Else
                                Return mbLogMisc
                        End Select
                End Select
            Catch ex As Exception
                Trace.WriteLine("ConnectionLog::LogType Error: " & ex.ToString, "Error")
            End Try
        End Function
        ''' <summary>
        ''' The name travels as ASCII bytes so the rename is ordered with pending messages on the
        ''' same queue; characters outside ASCII become question marks.
        ''' </summary>
        Public Sub Rename(ByVal psName As String)
            If Not moQueue Is Nothing Then
                Dim loItem As New LogItem(Nothing, LogMessageType.Rename, System.Text.Encoding.ASCII.GetBytes(psName))
                moQueue.Enqueue(loItem)
            End If
        End Sub
        ''' <summary>
        ''' If no stream is open, only msName changes and the next file opened takes the new name.
        ''' Otherwise the current file is closed, moved to the new name and reopened for append.
        ''' </summary>
        Private Sub RenameImp(ByVal poItem As LogItem)
            msName = System.Text.Encoding.ASCII.GetString(poItem.Data)
            Dim lsNewFilename As String = GetFileName()
            Try
                If Not moFileStream Is Nothing Then
                    ' Close current stream
                    moFileStream.Flush()
                    moFileStream.Close()
                    If msFilename <> "" Then
                        File.Move(msPath & msFilename, msPath & lsNewFilename)
                    End If
                    msFilename = lsNewFilename
                    ' And open a new stream.
                    moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
                End If
            Catch ex As Exception
                Trace.WriteLine("ConnectionLog::Rename Error: " & ex.ToString, "Error")
            End Try
        End Sub
        ''' <summary>
        ''' A name already ending in .T4ConnectionLog is used verbatim. Otherwise the GUID form
        ''' yields Name_Server_yyyyMMdd_HHmmss_GUID (or Client) and the plain form yields
        ''' Name_yyyyMMdd_HHmmss, both using local time and the extension.
        ''' </summary>
        Private Function GetFileName() As String
            ' File Name
            If msName.EndsWith(".T4ConnectionLog") Then
                GetFileName = msName
            ElseIf msGUID <> "" Then
                GetFileName = String.Format("{0}_{1}_{2:yyyyMMdd}_{2:HHmmss}_{3}.T4ConnectionLog", msName, CStr(IIf(mbServer, "Server", "Client")), Now, msGUID)
            Else
                GetFileName = String.Format("{0}_{1:yyyyMMdd}_{1:HHmmss}.T4ConnectionLog", msName, Now)
            End If
        End Function
        ''' <summary>
        ''' Can be called more than once; clearing the field makes later calls do nothing.
        ''' </summary>
        Public Sub Close()
            Try
                If Not moFileStream Is Nothing Then
                    moFileStream.Flush()
                    moFileStream.Close()
                    moFileStream = Nothing
                End If
            Catch ex As Exception

            End Try
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property
    End Class
End Namespace
