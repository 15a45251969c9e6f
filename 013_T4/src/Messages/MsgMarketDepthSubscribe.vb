Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Subscribes to a market's depth, or with DepthBuffer None unsubscribes.
    ''' </summary>
    Public Class MsgMarketDepthSubscribe : Inherits Message
        Public MarketID As String = ""
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public Group As String = ""
        Public DepthBuffer As DepthBuffer
        Public DepthLevels As DepthLevels
        Public Sub New()
            MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ContractID, ""))
            poWriter.Write(If(Group, ""))
            poWriter.Write(CInt(DepthBuffer))
            poWriter.Write(CInt(DepthLevels))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            ExchangeID = poReader.ReadString
            ContractID = poReader.ReadString
            Group = poReader.ReadString
            DepthBuffer = CType(poReader.ReadInt32, DepthBuffer)
            DepthLevels = CType(poReader.ReadInt32, DepthLevels)
        End Sub
    End Class
End Namespace
