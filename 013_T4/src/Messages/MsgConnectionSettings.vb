Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The client's bandwidth and compression wishes, sent after login.
    ''' </summary>
    Public Class MsgConnectionSettings : Inherits Message
        Public Bandwidth As BandwidthType
        Public Compressed As Boolean
        Public Sub New()
            MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(CInt(Bandwidth))
            poWriter.Write(Compressed)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Bandwidth = CType(poReader.ReadInt32, BandwidthType)
            Compressed = poReader.ReadBoolean
        End Sub
    End Class
End Namespace
