Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks for the markets of a contract that match a filter; the answer carries FilterID.
    ''' </summary>
    Public Class MsgMarketFilterRequest : Inherits Message
        Public FilterID As String = ""
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public ExpiryDate As Integer
        Public ContractType As ContractType
        Public StrategyType As StrategyType
        Public IncludeExpired As Boolean
        Public Sub New()
            MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(FilterID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ContractID, ""))
            poWriter.Write(ExpiryDate)
            poWriter.Write(CInt(ContractType))
            poWriter.Write(CInt(StrategyType))
            poWriter.Write(IncludeExpired)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            FilterID = poReader.ReadString
            ExchangeID = poReader.ReadString
            ContractID = poReader.ReadString
            ExpiryDate = poReader.ReadInt32
            ContractType = CType(poReader.ReadInt32, ContractType)
            StrategyType = CType(poReader.ReadInt32, StrategyType)
            IncludeExpired = poReader.ReadBoolean
        End Sub
    End Class
End Namespace
