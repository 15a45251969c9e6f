Imports System.IO

Namespace Messages
    ''' <summary>
    ''' One market with its price format. ExpiryDate is a yyyyMMdd number.
    ''' </summary>
    Public Class MsgMarketDetails : Inherits Message
        Public MarketID As String = ""
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public Group As String = ""
        Public Description As String = ""
        Public Details As String = ""
        Public MarketRef As String = ""
        Public Disabled As Boolean
        Public ContractType As ContractType
        Public StrategyType As StrategyType
        Public StrategyRatio As Double
        Public ExpiryDate As Integer
        Public LastTradingDate As Date
        Public Numerator As Integer
        Public Denominator As Integer
        Public PriceCode As String = ""
        Public TickValue As Double
        Public RTSNumerator As Integer
        Public RTSDenominator As Integer
        Public RTSPriceCode As String = ""
        Public RTSTickValue As Double
        Public RealDecimals As Integer
        Public DisplayDecimals As Integer
        Public OrderTypes As Integer
        Public VolumeIncrement As Integer
        Public VTT As String = ""
        Public ReadOnly Legs As New LegList
        Public Sub New()
            MyBase.New(MessageType.MARKET_DETAILS, MessageCategory.Misc)
        End Sub
        ''' <summary>
        ''' The legs of a strategy market.
        ''' </summary>
        Public Class LegList : Inherits List(Of LegItem)
        End Class
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ContractID, ""))
            poWriter.Write(If(Group, ""))
            poWriter.Write(If(Description, ""))
            poWriter.Write(If(Details, ""))
            poWriter.Write(If(MarketRef, ""))
            poWriter.Write(Disabled)
            poWriter.Write(CInt(ContractType))
            poWriter.Write(CInt(StrategyType))
            poWriter.Write(StrategyRatio)
            poWriter.Write(ExpiryDate)
            poWriter.Write(LastTradingDate.Ticks)
            poWriter.Write(Numerator)
            poWriter.Write(Denominator)
            poWriter.Write(If(PriceCode, ""))
            poWriter.Write(TickValue)
            poWriter.Write(RTSNumerator)
            poWriter.Write(RTSDenominator)
            poWriter.Write(If(RTSPriceCode, ""))
            poWriter.Write(RTSTickValue)
            poWriter.Write(RealDecimals)
            poWriter.Write(DisplayDecimals)
            poWriter.Write(OrderTypes)
            poWriter.Write(VolumeIncrement)
            poWriter.Write(If(VTT, ""))
            poWriter.Write(Legs.Count)
            For Each loItem As LegItem In Legs
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            ExchangeID = poReader.ReadString
            ContractID = poReader.ReadString
            Group = poReader.ReadString
            Description = poReader.ReadString
            Details = poReader.ReadString
            MarketRef = poReader.ReadString
            Disabled = poReader.ReadBoolean
            ContractType = CType(poReader.ReadInt32, ContractType)
            StrategyType = CType(poReader.ReadInt32, StrategyType)
            StrategyRatio = poReader.ReadDouble
            ExpiryDate = poReader.ReadInt32
            LastTradingDate = New Date(poReader.ReadInt64)
            Numerator = poReader.ReadInt32
            Denominator = poReader.ReadInt32
            PriceCode = poReader.ReadString
            TickValue = poReader.ReadDouble
            RTSNumerator = poReader.ReadInt32
            RTSDenominator = poReader.ReadInt32
            RTSPriceCode = poReader.ReadString
            RTSTickValue = poReader.ReadDouble
            RealDecimals = poReader.ReadInt32
            DisplayDecimals = poReader.ReadInt32
            OrderTypes = poReader.ReadInt32
            VolumeIncrement = poReader.ReadInt32
            VTT = poReader.ReadString
            Legs.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New LegItem
                loItem.Read(poReader)
                Legs.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One leg of a strategy market.
        ''' </summary>
        Public Class LegItem
            Public MarketID As String = ""
            Public Volume As Integer
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(MarketID, ""))
                poWriter.Write(Volume)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                MarketID = poReader.ReadString
                Volume = poReader.ReadInt32
            End Sub
        End Class
    End Class
End Namespace
