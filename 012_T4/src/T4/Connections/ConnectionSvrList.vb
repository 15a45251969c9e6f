#Region " Imports "

Imports T4.Message

Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography


#End Region

Namespace T4.Connections
	''' -----------------------------------------------------
	''' <class>
	''' 	<name>ConnectionSvrConfiguration</name>
	'''		<description>
	'''			A list of configured servers
	''' </description>
	''' -----------------------------------------------------
	Public Class ConnectionSvrConfiguration

		Private moCol As New ArrayList

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>New</name>
		'''		<description>
		'''			Constructor
		''' 	</description>
		''' -----------------------------------------------------
		Public Sub New(ByVal psParentID As String)
		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>New</name>
		'''		<description>
		'''			Constructor
		''' 	</description>
		''' <param name="poNode">parent XML node</param>
		''' -----------------------------------------------------
		Public Sub New(ByVal poNode As XmlNode)
			LoadConnections(poNode)
		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>LoadConnections</name>
		'''		<description>
		'''			Load the connection servers
		'''		</description>
		''' <param name="poNode">parent XML node</param>
		''' -----------------------------------------------------
		Private Sub LoadConnections(ByVal poNode As XmlNode)
			Dim loNode As XmlNode
			Dim loConnection As ConnectionServer

			For Each loNode In poNode.ChildNodes
				' Comments, whitespace and text nodes are skipped. Every element child becomes a
				' server whether or not it has attributes.
				If loNode.NodeType = XmlNodeType.Element Then
					loConnection = New ConnectionServer(loNode)
					moCol.Add(loConnection)
				End If
			Next

		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>Add</name>
		'''		<description>
		'''			Add a connection server
		'''		</description>
		'''	<param name="psID">Instance ID</param>
		''' <param name="psDescription">Description</param>
		''' <param name="pbEnabled">Enabled?</param>
		''' <returns>ConnectionServer object for new server</returns>
		''' -----------------------------------------------------
		Public Function Add(ByVal psID As String, ByVal psDescription As String, ByVal pbEnabled As Boolean) As ConnectionServer
			Dim loConnection As New ConnectionServer(psID, psDescription, pbEnabled)

			moCol.Add(loConnection)

			Return loConnection
		End Function

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>PropertyItem</name>
		'''		<description>
		'''			Get server configuration
		'''		</description>
		''' <param name="index">server index</param>
		''' <returns>Server configuration object</returns>
		''' -----------------------------------------------------
		Public ReadOnly Property Item(ByVal index As Integer) As ConnectionServer
			Get
				Dim loServer As ConnectionServer

				Try
					' An index out of range does not throw. If at least one server exists, the
					' error is traced and the first server is returned. If the list is empty,
					' Nothing is returned. Callers cannot tell a fallback from a real hit, so
					' check Count first when the index matters.
					loServer = DirectCast(moCol(index), ConnectionServer)
				Catch ex As Exception
					If moCol.Count > 0 Then
						Trace.WriteLine(String.Format("ConnectionSvrConfiguration::Item Error accessing item [{0}], Count [{1}], returning item 0 instead, Error: {2}", index, moCol.Count, ex.ToString), "Error")
						loServer = DirectCast(moCol(0), ConnectionServer)
						Return loServer
					Else
						Trace.WriteLine(String.Format("ConnectionSvrConfiguration::Item Error accessing item [{0}], Count [{1}], returning nothing, Error: {2}", index, moCol.Count, ex.ToString), "Error")
						Return Nothing
					End If
				End Try

				Return loServer
			End Get
		End Property

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>PropertyCount</name>
		'''		<description>
		'''			Number of configured connection servers
		'''		</description>
		''' <returns>Count of configured connection servers</returns>
		''' -----------------------------------------------------
		Public ReadOnly Property Count() As Integer
			Get
				Return moCol.Count
			End Get
		End Property

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>GetEnumerator</name>
		'''		<description>
		'''			Enumerator
		'''		</description>
		''' <returns>Enumerator</returns>
		''' -----------------------------------------------------
		Public Function GetEnumerator() As System.Collections.IEnumerator
			Dim loEnum As System.Collections.IEnumerator

			loEnum = moCol.GetEnumerator
			Return loEnum
		End Function

		''' =====================================================
		''' <class>
		''' 	<name>ConnectionServer</name>
		'''		<description>
		'''			A connection server
		''' </description>
		''' =====================================================
		Public Class ConnectionServer

			Public ReadOnly ID As String
			Public ReadOnly Description As String
			Public ReadOnly Enabled As Boolean

			Private moHash As New Hashtable

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>New</name>
			'''		<description>
			'''			Constructor
			''' 	</description>
			''' <param name="poConfig">Dictionary of configuration elements and values</param>
			''' -----------------------------------------------------
			Public Sub New(ByVal poConfig As IDictionary)

				'' Load config from Dictionary
				ID = UCase(System.Guid.NewGuid.ToString)
				' Each dictionary-built server gets a fresh upper-case GUID as ID and Description
				' and is always enabled, so two servers built from the same dictionary never share
				' an ID.
				Description = ID
				Enabled = True
				' A value that is empty, or Nothing (CStr(Nothing) is ""), takes the default on
				' the right. IIf evaluates both branches, so poConfig.Item is read twice per key.
				' The defaults here must match those in the XML and ID constructors.
				moHash.Add("Type", CStr(IIf(Not CStr(poConfig.Item("Type")) = "", poConfig.Item("Type"), "SSLConnection")))
				moHash.Add("HostAddress", CStr(IIf(Not CStr(poConfig.Item("HostAddress")) = "", poConfig.Item("HostAddress"), "")))
				moHash.Add("Compress", CStr(IIf(Not CStr(poConfig.Item("Compress")) = "", poConfig.Item("Compress"), "False")))
				moHash.Add("Timer", CStr(IIf(Not CStr(poConfig.Item("Timer")) = "", poConfig.Item("Timer"), "30000")))
				moHash.Add("MaxPendingHeartbeats", CStr(IIf(Not CStr(poConfig.Item("MaxPendingHeartbeats")) = "", poConfig.Item("MaxPendingHeartbeats"), "3")))
				moHash.Add("MaxNotReadyMessages", CStr(IIf(Not CStr(poConfig.Item("MaxNotReadyMessages")) = "", poConfig.Item("MaxNotReadyMessages"), "100")))
				moHash.Add("Log", CStr(IIf(Not CStr(poConfig.Item("Log")) = "", poConfig.Item("Log"), "False")))
				moHash.Add("LogPath", CStr(IIf(Not CStr(poConfig.Item("LogPath")) = "", poConfig.Item("LogPath"), "")))
				moHash.Add("LogMaxFileSize", CStr(IIf(Not CStr(poConfig.Item("LogMaxFileSize")) = "", poConfig.Item("LogMaxFileSize"), "5")))
				moHash.Add("LogCompress", CStr(IIf(Not CStr(poConfig.Item("LogCompress")) = "", poConfig.Item("LogCompress"), "False")))
				moHash.Add("LogOrders", CStr(IIf(Not CStr(poConfig.Item("LogOrders")) = "", poConfig.Item("LogOrders"), "False")))
				moHash.Add("LogAccounts", CStr(IIf(Not CStr(poConfig.Item("LogAccounts")) = "", poConfig.Item("LogAccounts"), "False")))
				moHash.Add("LogDepth", CStr(IIf(Not CStr(poConfig.Item("LogDepth")) = "", poConfig.Item("LogDepth"), "False")))
				moHash.Add("LogMisc", CStr(IIf(Not CStr(poConfig.Item("LogMisc")) = "", poConfig.Item("LogMisc"), "False")))
				moHash.Add("MaxReceiveQueueDelay", CStr(IIf(Not CStr(poConfig.Item("MaxReceiveQueueDelay")) = "", poConfig.Item("MaxReceiveQueueDelay"), "30000")))
				moHash.Add("MaxSendQueueDelay", CStr(IIf(Not CStr(poConfig.Item("MaxSendQueueDelay")) = "", poConfig.Item("MaxSendQueueDelay"), "10000")))
				moHash.Add("MaxSendQueueMessages", CStr(IIf(Not CStr(poConfig.Item("MaxSendQueueMessages")) = "", poConfig.Item("MaxSendQueueMessages"), "10000")))
				moHash.Add("MaxSendQueueMemory", CStr(IIf(Not CStr(poConfig.Item("MaxSendQueueMemory")) = "", poConfig.Item("MaxSendQueueMemory"), "10000000")))
				' The trace shows the settings at construction only. Later calls to Add are not
				' traced.
				TraceDetails()

			End Sub

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>New</name>
			'''		<description>
			'''			Constructor with an XmlNode
			''' 	</description>
			''' <param name="poNode">Xml node</param>
			''' -----------------------------------------------------
			Public Sub New(ByVal poNode As XmlNode)

				'' Load config from node
				ID = poNode.Name
				' The element name becomes the ID. Duplicate element names are not rejected, so
				' the list can hold two servers with the same ID.
				Description = ID
				Enabled = XMLUtil.GetAttribute(poNode, "Enabled", "True")
				' Attribute names and defaults must stay in step with the dictionary and ID
				' constructors. Code reading moHash relies on every key being present.
				moHash.Add("Type", XMLUtil.GetAttribute(poNode, "Type", "SSLConnection"))
				moHash.Add("HostAddress", XMLUtil.GetAttribute(poNode, "HostAddress", ""))
				moHash.Add("Compress", XMLUtil.GetAttribute(poNode, "Compress", "False"))
				moHash.Add("Timer", XMLUtil.GetAttribute(poNode, "Timer", "30000"))
				moHash.Add("MaxPendingHeartbeats", XMLUtil.GetAttribute(poNode, "MaxPendingHeartbeats", "3"))
				moHash.Add("MaxNotReadyMessages", XMLUtil.GetAttribute(poNode, "MaxNotReadyMessages", "100"))
				moHash.Add("Log", XMLUtil.GetAttribute(poNode, "Log", "False"))
				moHash.Add("LogPath", XMLUtil.GetAttribute(poNode, "LogPath", ""))
				moHash.Add("LogMaxFileSize", XMLUtil.GetAttribute(poNode, "LogMaxFileSize", "5"))
				moHash.Add("LogCompress", XMLUtil.GetAttribute(poNode, "LogCompress", "False"))
				moHash.Add("LogOrders", XMLUtil.GetAttribute(poNode, "LogOrders", "False"))
				moHash.Add("LogAccounts", XMLUtil.GetAttribute(poNode, "LogAccounts", "False"))
				moHash.Add("LogDepth", XMLUtil.GetAttribute(poNode, "LogDepth", "False"))
				moHash.Add("LogMisc", XMLUtil.GetAttribute(poNode, "LogMisc", "False"))
				moHash.Add("MaxReceiveQueueDelay", XMLUtil.GetAttribute(poNode, "MaxReceiveQueueDelay", "30000"))
				moHash.Add("MaxSendQueueDelay", XMLUtil.GetAttribute(poNode, "MaxSendQueueDelay", "10000"))
				moHash.Add("MaxSendQueueMessages", XMLUtil.GetAttribute(poNode, "MaxSendQueueMessages", "10000"))
				moHash.Add("MaxSendQueueMemory", XMLUtil.GetAttribute(poNode, "MaxSendQueueMemory", "10000000"))
				TraceDetails()

			End Sub

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>New</name>
			'''		<description>
			'''			Constructor
			''' 	</description>
			''' <param name="psID">ID</param>
			''' <param name="psDescription">Description</param>
			''' <param name="pbEnabled">True if enabled</param>
			''' -----------------------------------------------------
			Friend Sub New(ByVal psID As String, ByVal psDescription As String, ByVal pbEnabled As Boolean)

				ID = psID
				Description = psDescription
				Enabled = pbEnabled
				' These defaults make a code-built server identical to one read from an element
				' with no attributes.
				moHash.Add("Type", "SSLConnection")
				moHash.Add("HostAddress", "")
				moHash.Add("Compress", "False")
				moHash.Add("Timer", "30000")
				moHash.Add("MaxPendingHeartbeats", "3")
				moHash.Add("MaxNotReadyMessages", "100")
				moHash.Add("Log", "False")
				moHash.Add("LogPath", "")
				moHash.Add("LogMaxFileSize", "5")
				moHash.Add("LogCompress", "False")
				moHash.Add("LogOrders", "False")
				moHash.Add("LogAccounts", "False")
				moHash.Add("LogDepth", "False")
				moHash.Add("LogMisc", "False")
				moHash.Add("MaxReceiveQueueDelay", "30000")
				moHash.Add("MaxSendQueueDelay", "10000")
				moHash.Add("MaxSendQueueMessages", "10000")
				moHash.Add("MaxSendQueueMemory", "10000000")
				TraceDetails()
			End Sub

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>TraceDetails</name>
			'''		<description>
			'''			Write the config to the trace
			'''		</description>
			''' -----------------------------------------------------
			Private Sub TraceDetails()
				Dim loXmlDocument As New XmlDocument
				Dim loRootNode As XmlNode
				Dim loEntry As DictionaryEntry

				loRootNode = loXmlDocument.CreateNode(XmlNodeType.Element, "ConnectionServer", "")
				loXmlDocument.AppendChild(loRootNode)

				' Attributes appear in Hashtable order, not the order the constructor added them.
				For Each loEntry In moHash
					XMLUtil.SaveAttribute(loRootNode, loEntry.Key, loEntry.Value)
				Next

				System.Diagnostics.Trace.WriteLine("ConnectionSvrConfiguration::ConnectionServer::TraceDetails " & XMLUtil.FormatXML(loRootNode.OuterXml), "Connection")
			End Sub

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>Add</name>
			'''		<description>
			'''			Sets a config attribute. If the attribute does not exist,
			'''			it is added. If it does exist, it gets replaced.
			'''		</description>
			''' <param name="psTag">configuration tag</param>
			''' <param name="poValue">value of config element</param>
			''' -----------------------------------------------------
			Public Sub Add(ByVal psTag As String, ByVal poValue As Object)
				' Removing first lets Add replace a value where Hashtable.Add alone would throw on
				' a duplicate key. Keys are case-sensitive, so "type" and "Type" are separate
				' entries.
				If moHash.Contains(psTag) Then moHash.Remove(psTag)
				moHash.Add(psTag, poValue)

			End Sub

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>PropertyItem</name>
			'''		<description>
			'''			Get configuration value from index
			'''		</description>
			''' <param name="index">configuration index</param>
			''' <returns>configuration value</returns>
			''' -----------------------------------------------------
			Public ReadOnly Property Item(ByVal index As Integer) As String
				Get
					' Hashtable has no positional access, so the values are copied and indexed
					' in the same order GetEnumerator returns them.
					Dim loValues As New ArrayList(moHash.Values)
					Return CStr(loValues(index))
				End Get
			End Property

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>PropertyItem</name>
			'''		<description>
			'''			Get configuration value from key
			'''		</description>
			''' <param name="key">configuration key</param>
			''' <returns>configuration value</returns>
			''' -----------------------------------------------------
			Public ReadOnly Property Item(ByVal key As String) As String
				Get
					' A key that is not present returns Nothing rather than throwing.
					Return moHash.Item(key)
				End Get
			End Property

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>PropertyCount</name>
			'''		<description>
			'''			Number of configuration elements
			'''		</description>
			''' <returns>count of configuration elements</returns>
			''' -----------------------------------------------------
			Public ReadOnly Property Count() As Integer
				Get
					Return moHash.Count
				End Get
			End Property

			''' -----------------------------------------------------
			''' <method>
			''' 	<name>GetEnumerator</name>
			'''		<description>
			'''			Enumerator
			'''		</description>
			''' <returns>Enumerator</returns>
			''' -----------------------------------------------------
			Public Function GetEnumerator() As System.Collections.IEnumerator
				Dim loEnum As System.Collections.IEnumerator

				' Only values are enumerated, not keys, and Hashtable order bears no relation to
				' insertion order.
				loEnum = moHash.Values.GetEnumerator
				Return loEnum
			End Function


		End Class

	End Class

	''' -----------------------------------------------------
	''' <class>
	''' 	<name>ConnectionSvrList</name>
	'''		<description>
	'''			A list of connection servers
	''' </description>
	''' -----------------------------------------------------
	Public Class ConnectionSvrList
		Implements IDisposable

		''' <summary>
		''' Connection and ConnectionError are re-raised for every enabled server. The first
		''' argument tells subscribers which server raised them.
		''' </summary>
		Public Event Connection(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection)
		Public Event ConnectionError(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)

		Private moConfig As ConnectionSvrConfiguration
		Private moCol As New ArrayList
		Private msParentID As String

		Private menState As ConnectionSvrState
		Private moTimer As Threading.Timer
		Private mbShouldBeListening As Boolean = False

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>ConnectionHandler</name>
		'''		<description>
		'''			Handles a new connection from a connection server
		'''		</description>
		''' <param name="poConnectionSvr">Connection server that raised the event</param>
		''' <param name="poConnection">Connection object of client connection</param>
		''' -----------------------------------------------------
		Public Sub ConnectionHandler(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection)

			RaiseEvent Connection(poConnectionSvr, poConnection)

		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>New</name>
		'''		<description>
		'''			Constructor of the connection services list based on instance.config file
		'''		</description>
		'''	<param name="poConfig">parsed elements</param>
		''' -----------------------------------------------------
		Public Sub New(ByVal poConfig As ConnectionSvrConfiguration)
			moConfig = poConfig
			Init()
		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>Dispose</name>
		'''		<description>
		'''			Dispose of the object
		'''		</description>
		''' -----------------------------------------------------
		Public Sub Dispose() Implements IDisposable.Dispose
			Try
				' Any exception from disposing or stopping is swallowed, so Dispose never throws.
				If Not moTimer Is Nothing Then moTimer.Dispose()
				StopListening()
			Catch ex As Exception

			End Try
		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>Init</name>
		'''		<description>
		'''			Initialise the connection servers
		'''		</description>
		''' -----------------------------------------------------
		Private Sub Init()

			Dim loConnectionSvr As ConnectionSvr
			Dim loEnum As ConnectionSvrConfiguration.ConnectionServer

			' For Each works here through the public GetEnumerator of ConnectionSvrConfiguration.
			For Each loEnum In moConfig
				' Disabled servers get no ConnectionSvr, so Count and indexes here can differ from
				' those of the configuration.
				If loEnum.Enabled Then
					loConnectionSvr = ConnectionSvr.CreateConnectionSvr(loEnum)
					moCol.Add(loConnectionSvr)
					AddHandler loConnectionSvr.Connection, AddressOf ConnectionHandler
					AddHandler loConnectionSvr.ConnectionError, AddressOf ConnectionErrorHandler
				End If
			Next

		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>Listen</name>
		'''		<description>
		'''			Start listening for connections from clients on any servers configured
		'''		</description>
		'''	<returns>True if no trappable errors</returns>
		''' -----------------------------------------------------
		Public Function Listen() As Boolean

			' The return value is always True. Whether servers are listening is only known from
			' ConnectionState after the timer has ticked. The first tick runs at once on a
			' thread-pool thread, then every 60000 ms retries servers that are not listening.
			mbShouldBeListening = True
			' A second Listen call reuses the running timer instead of adding another one.
			If moTimer Is Nothing Then
				moTimer = New Threading.Timer(AddressOf OnTimer, Nothing, 0, 60000)
			End If
			Return True

		End Function

		Private Sub OnTimer(ByVal state As Object)

			Dim nSuccessful As Integer
			Dim nFailed As Integer
			Dim bSuccess As Boolean
			Dim loConnectionSvr As ConnectionSvr
			' The flag lets a tick that starts after StopListening report Stopped instead of
			' restarting servers.
			SyncLock moCol
			If (mbShouldBeListening) Then
				nSuccessful = 0
				nFailed = 0
				For Each loConnectionSvr In moCol
					' A server that is already listening counts as a success and is not restarted.
					bSuccess = True
					If (Not loConnectionSvr.IsListening()) Then
						bSuccess = loConnectionSvr.StartListening()
					End If
					If (bSuccess) Then nSuccessful = nSuccessful + 1 Else nFailed = nFailed + 1
				Next
				' Zero enabled servers also meet this test (0 = 0), so an empty list reports
				' Listening. With three servers of which two start, nSuccessful is 2 and the state
				' is PartiallyListening.
				If nSuccessful = moCol.Count Then
					menState = ConnectionSvrState.Listening
				ElseIf nSuccessful > 0 Then
					menState = ConnectionSvrState.PartiallyListening
				Else
					menState = ConnectionSvrState.FailedToListen
				End If
			Else
				menState = ConnectionSvrState.Stopped
			End If
			End SyncLock

		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>StopListening</name>
		'''		<description>
		'''			Stop listening for connections on any servers.
		'''		</description>
		''' -----------------------------------------------------
		Public Sub StopListening()

			Dim loConnectionSvr As ConnectionSvr
			' The flag is cleared before the timer is disposed so a tick that begins meanwhile
			' does not start servers again.
			SyncLock moCol
			mbShouldBeListening = False
			If Not moTimer Is Nothing Then
				moTimer.Dispose()
				moTimer = Nothing
			End If

			For Each loConnectionSvr In moCol
				loConnectionSvr.StopListening()
			Next
			menState = ConnectionSvrState.Stopped
			End SyncLock

		End Sub

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>PropertyItem</name>
		'''		<description>
		'''			Get next Connection Server
		'''		</description>
		''' <param name="index">connection server index</param>
		''' <returns>Connection Server object</returns>
		''' -----------------------------------------------------
		Public ReadOnly Property Item(ByVal index As Integer) As ConnectionSvr
			Get
				' Unlike the configuration list, an index out of range throws here.
				Return DirectCast(moCol(index), ConnectionSvr)
			End Get
		End Property

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>PropertyCount</name>
		'''		<description>
		'''			Number of configured connection servers
		'''		</description>
		''' <returns>Number of configured connection servers</returns>
		''' -----------------------------------------------------
		Public ReadOnly Property Count() As Integer
			Get
				Return moCol.Count
			End Get
		End Property

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>GetEnumerator</name>
		'''		<description>
		'''			Enumerator
		'''		</description>
		''' <returns>Enumerator</returns>
		''' -----------------------------------------------------
		Public Function GetEnumerator() As System.Collections.IEnumerator
			Dim loEnum As System.Collections.IEnumerator

			loEnum = moCol.GetEnumerator
			Return loEnum
		End Function

		''' -----------------------------------------------------
		''' <method>
		''' 	<name>ConnectionErrorHandler</name>
		'''		<description>
		'''			Handles a connection error from a connection server
		'''		</description>
		''' <param name="poConnectionSvr">Connection server that raised the event</param>
		''' <param name="Description">Error message</param>
		''' <param name="Source">Error source</param>
		''' -----------------------------------------------------
		Public Sub ConnectionErrorHandler(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)

			' Description and Source pass through ByRef, so a change made by a subscriber reaches
			' the server that raised the error.
			RaiseEvent ConnectionError(poConnectionSvr, Description, Source)

		End Sub

		''' <summary>
		''' Before the first tick this holds the enum's zero value. After that it reflects the last
		''' completed tick or StopListening.
		''' </summary>
		Public ReadOnly Property ConnectionState() As ConnectionSvrState
			Get
				Return menState
			End Get
		End Property
	End Class

End Namespace
