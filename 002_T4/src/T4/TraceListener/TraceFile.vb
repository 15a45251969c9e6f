' Opens a per-process, append-only log file and writes batches of trace messages to it, one XML
' element per line. The constructor builds a name from the path prefix, an optional instance, the
' process id, the current time and a log-kind extension, then wraps the stream in an auto-flushing
' synchronized writer. WriteLine formats each message through SaveAttribute and adds the written
' character count to FileSize. Failures in the constructor and in WriteLine go to the Application
' event log under source T4 instead of being thrown.
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace T4.TraceListener
    Class TraceFile : Implements IDisposable
        'File writer.
        Private moWriter As TextWriter
        Private msFilename As String
        Private mlFileSize As Long
        ''' <summary>
        ''' With prefix "app", instance "A" and process id 1234, the name is
        ''' app_A_1234_yyyyMMdd_HHmmss.T4TraceLog, with the date and time filled in. The extension
        ''' is T4TraceErrorLog when pbErrorLog is set.
        ''' </summary>
        Public Sub New(ByVal psPathFile As String, ByVal psInstance As String, ByVal pbErrorLog As Boolean)
            Try
                'Get PID.
                Dim liProcID As Integer = System.Diagnostics.Process.GetCurrentProcess.Id
                Dim lsPID As String = liProcID.ToString

                'Instance
                Dim lsInstance As String = ""
                If psInstance <> "" Then
                    lsInstance = String.Format("{0}_", psInstance)
                End If

                'Which type of log?
                Dim lsTraceHeader As String
                If pbErrorLog Then
                    lsTraceHeader = "T4TraceErrorLog"
                Else
                    lsTraceHeader = "T4TraceLog"
                End If

                'Create file.
                msFilename = String.Format("{0}_{1}{2}_{3:yyyyMMdd}_{3:HHmmss}.{4}", psPathFile, lsInstance, lsPID, Now, lsTraceHeader)

                'Open file for shared access.
                Dim loFileStream As New FileStream(Me.msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
                Dim loStreamWriter As New StreamWriter(loFileStream, System.Text.Encoding.UTF8)
                loStreamWriter.AutoFlush = True
                ' The synchronized wrapper serializes concurrent WriteLine and Flush calls.
                moWriter = TextWriter.Synchronized(loStreamWriter)

                'Filesize check.
                mlFileSize = 0
            Catch ex As Exception
                Try
                    ' Creating an event source can fail without administrative rights; that
                    ' failure is swallowed below.
                    If Not EventLog.SourceExists("T4") Then
                        EventLog.CreateEventSource("T4", "Application")
                    End If
                    EventLog.WriteEntry("T4", "TraceFile::New Error: " & ex.ToString, EventLogEntryType.Error)
                Catch eventLogEx As Exception
                    ' do nothing on eventlog fail
                End Try
            End Try
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Close()
        End Sub
        ''' <summary>
        ''' Setting the writer to Nothing makes later Close and WriteLine calls do nothing, so
        ''' Dispose can be called more than once.
        ''' </summary>
        Private Sub Close()
            If moWriter IsNot Nothing Then
                Try
                    moWriter.Flush()
                    moWriter.Close()
                Catch ex As Exception
                End Try
                moWriter = Nothing
            End If
        End Sub
        ''' <summary>
        ''' If the writer is Nothing or already closed, the resulting exception is swallowed.
        ''' </summary>
        Public Sub Flush()
            Try
                moWriter.Flush()
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Each item must be a MsgTraceMessage; any other type throws InvalidCastException inside
        ''' the Try. The whole batch is built before anything is written, so a failure writes
        ''' nothing.
        ''' </summary>
        Public Sub WriteLine(ByVal poList As ICollection)
            If moWriter IsNot Nothing Then
                Try
                    'Build result items.
                    Dim loXMLDoc As New XmlDocument
                    Dim loResultItems As New StringBuilder
                    For Each loMessage As MsgTraceMessage In poList
                        ' The attributes are d for the time in round-trip "o" format, t for the
                        ' thread, c for the category, m for the message and s for the sequence.
                        Dim loNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, "i", "")
                        SaveAttribute(loNode, "d", String.Format("{0:o}", loMessage.Time), True)
                        SaveAttribute(loNode, "t", loMessage.Thread, True)
                        SaveAttribute(loNode, "c", loMessage.Category, True)
                        ' Platform newlines become the literal text \n\r, so each element stays on
                        ' one line.
                        SaveAttribute(loNode, "m", loMessage.Message.Replace(System.Environment.NewLine, "\n\r"), True)
                        SaveAttribute(loNode, "s", loMessage.Sequence.ToString, True)
                        loResultItems.Append(loNode.OuterXml)
                        loResultItems.Append(Environment.NewLine)
                    Next

                    'Write.
                    moWriter.Write(loResultItems.ToString)
                    ' This counts characters, not encoded bytes. Non-ASCII text takes more bytes
                    ' in UTF-8, so FileSize can be smaller than the file's actual size.
                    mlFileSize += loResultItems.ToString.Length
                Catch ex As Exception
                    Try
                        If Not EventLog.SourceExists("T4") Then
                            EventLog.CreateEventSource("T4", "Application")
                        End If
                        EventLog.WriteEntry("T4", "TraceFile::WriteLine Error: " & ex.ToString, EventLogEntryType.Error)
                    Catch eventLogEx As Exception
                        ' do nothing on eventlog fail
                    End Try
                End Try
            End If
        End Sub
        Public ReadOnly Property FileSize() As Long
            Get
                Return mlFileSize
            End Get
        End Property
        ''' <summary>
        ''' With pbAlwaysAdd True, as in every call above, the attribute is added even when the
        ''' value is empty.
        ''' </summary>
        Private Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String, ByVal pbAlwaysAdd As Boolean)
            If Not String.IsNullOrEmpty(psValue) OrElse pbAlwaysAdd Then
                Dim loAttribute As XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
                loAttribute.Value = psValue
                poNode.Attributes.Append(loAttribute)
            End If
        End Sub
    End Class
End Namespace
