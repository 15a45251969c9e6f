Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks for the contracts of one exchange.
    ''' </summary>
    Public Class MsgContractRequest : Inherits Message
        Public ExchangeID As String = ""
        Public Sub New()
            MyBase.New(MessageType.ContractRequest, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(ExchangeID, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            ExchangeID = poReader.ReadString
        End Sub
    End Class
End Namespace
