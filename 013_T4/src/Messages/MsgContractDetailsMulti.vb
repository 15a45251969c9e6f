Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The contracts of one exchange, one MsgContractDetails2 each.
    ''' </summary>
    Public Class MsgContractDetailsMulti : Inherits MessageArray
        Public ExchangeID As String = ""
        Public Sub New()
            MyBase.New(MessageType.MsgContractDetailsMulti, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(ExchangeID, ""))
            MyBase.WriteFields(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            ExchangeID = poReader.ReadString
            MyBase.ReadFields(poReader)
        End Sub
    End Class
End Namespace
