' Frames outgoing messages over a plain TCP socket with a one-character type code, a 2-byte
' big-endian body length, and then the body. The code depends on both the message type and
' ICEMessageVersion. Unmapped types return False unsent, and any exception disconnects.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Net

Namespace T4.Connections

   Public Class ICEImpactSocketConnection
      Inherits BaseSocketConnection

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)
         Batching = BatchSetting.None
      End Sub

#End Region

#Region " Member variables "
      ''' <summary>
      ''' Given together with each message type to GetICEMessageTypeCodeFromMessageType when the
      ''' code is looked up.
      ''' </summary>
      Private menICEMessageVersion As T4.Messages.ICEImpact.MessageVersion
#End Region

#Region " Properties "

      Public Property ICEMessageVersion() As T4.Messages.ICEImpact.MessageVersion
         Get
            Return menICEMessageVersion
         End Get
         Set(value As T4.Messages.ICEImpact.MessageVersion)
            menICEMessageVersion = value
         End Set
      End Property

#End Region

#Region " Overrides "

      Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
         Try
            Dim lsMessageTypeCode As String = T4.Messages.ICEImpact.GetICEMessageTypeCodeFromMessageType(poMessage.MessageType, menICEMessageVersion)
            ' With no code, the send is traced at verbose level and dropped, returning False.
            If lsMessageTypeCode = String.Empty Then
               If goSwitchTrace.TraceVerbose Then Trace.WriteLine("ICEImpactSocketConnection::OnSendMessage " & GetDescription() & " Attempted to send invalid message type.", "Connection")
               Return False
            End If

            ' BinaryWriter's default UTF-8 encoding writes the first code character as a single
            ' byte when it is ASCII.
            Dim loStream As New System.IO.MemoryStream
            Dim loWriter As New System.IO.BinaryWriter(loStream)

            ' Add message type
            loWriter.Write(lsMessageTypeCode(0))

            ' Add message lenght
            Dim lnLength As Int16 = CShort(poMessage.Bytes.Length)
            ' On little-endian hosts the length is byte-swapped, so a 300-byte body goes out as
            ' 0x01 0x2C. CShort throws above 32767 bytes, and that exception disconnects.
            If BitConverter.IsLittleEndian Then
               lnLength = IPAddress.HostToNetworkOrder(lnLength)
            End If
            loWriter.Write(lnLength)

            ' Write out the message
            loWriter.Write(poMessage.Bytes)
            Return OnSendMessageImp(loStream.ToArray()) ' returns false if disconnected
         Catch loEx As Exception
            StandardDisconnectOnError("ICEImpactSocketConnection::OnSendMessage", "Error", loEx)
         End Try
      End Function

#End Region

   End Class

End Namespace
