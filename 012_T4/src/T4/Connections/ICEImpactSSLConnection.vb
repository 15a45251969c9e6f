' Frames outgoing messages over SSL with a one-character type code, a 2-byte big-endian body
' length, and then the body. The type code is chosen from the message type and the configured
' ICEMessageVersion. Types with no code are refused without sending, and exceptions disconnect the
' connection.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Net


Namespace T4.Connections

   Public Class ICEImpactSSLConnection
      Inherits BaseSSLConnection

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 100000, 100000)
         Batching = BatchSetting.None
      End Sub

#End Region

#Region " Member variables "
      ''' <summary>
      ''' Passed with each message type to GetICEMessageTypeCodeFromMessageType when the type code
      ''' is chosen.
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
            ' An empty code means no mapping exists; the attempt is traced at verbose level and
            ' the function returns False.
            If lsMessageTypeCode = String.Empty Then
               If goSwitchTrace.TraceVerbose Then Trace.WriteLine("ICEImpactSSLConnection::OnSendMessage " & GetDescription() & " Attempted to send invalid message type.", "Connection")
               Return False
            End If

            ' Only the first character of the code is written, as one byte for an ASCII character
            ' under BinaryWriter's default UTF-8 encoding.
            Dim loStream As New System.IO.MemoryStream
            Dim loWriter As New System.IO.BinaryWriter(loStream)

            ' Add message type
            loWriter.Write(lsMessageTypeCode(0))

            ' Add message lenght
            Dim lnLength As Int16 = CShort(poMessage.Bytes.Length)
            ' The swap gives network order, so a 300-byte body is written as bytes 0x01 0x2C.
            ' Bodies longer than 32767 bytes make CShort throw, which disconnects.
            If BitConverter.IsLittleEndian Then
               lnLength = IPAddress.HostToNetworkOrder(lnLength)
            End If
            loWriter.Write(lnLength)

            ' Write out the message
            loWriter.Write(poMessage.Bytes)
            Return OnSendMessageImp(loStream.ToArray()) ' returns false if disconnected
         Catch loEx As Exception
            StandardDisconnectOnError("ICEImpactSSLConnection::OnSendMessage", "Error", loEx)
         End Try
      End Function

#End Region

   End Class

End Namespace
