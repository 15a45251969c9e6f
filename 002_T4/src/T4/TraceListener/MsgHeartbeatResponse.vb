' A heartbeat reply carrying a timestamp and a CPU usage figure. It serializes as a fixed 12-byte
' payload, an Int64 followed by an Int32, in BinaryWriter's little-endian form. The build and
' parse methods share the same field order.
Imports System.IO

Namespace T4.TraceListener
    Class MsgHeartbeatResponse : Inherits Message
        Private mlTimeStamp As Long
        Private miCPUUsage As Integer
        Public Sub New()
            MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc)
        End Sub
        'Info:
        Public Property TimeStamp() As Long
            Get
                Return mlTimeStamp
            End Get
            Set(ByVal plValue As Long)
                mlTimeStamp = plValue
            End Set
        End Property
        Public Property CPUUsage() As Integer
            Get
                Return miCPUUsage
            End Get
            Set(ByVal piValue As Integer)
                miCPUUsage = piValue
            End Set
        End Property
        'Build the data array.
        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim loStream As New MemoryStream
            Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)
            loWriter.Write(mlTimeStamp)         'Int64.
            loWriter.Write(miCPUUsage)          'Int32.
            Return loStream.ToArray
        End Function
        'Init from data.
        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Dim loStream As New MemoryStream(pbData)
            Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)
            mlTimeStamp = loReader.ReadInt64()
            miCPUUsage = loReader.ReadInt32()
        End Sub
        'Build the XML array.
        Protected Overrides Function BuildMessageXML() As String
            Return String.Format("<{0} Timestamp=""{1}"" CPUUsage=""{2}""></{3}>", Me.MessageType.ToString, mlTimeStamp, miCPUUsage, Me.MessageType.ToString)
        End Function
    End Class
End Namespace
