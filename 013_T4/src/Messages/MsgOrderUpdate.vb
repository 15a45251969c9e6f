Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The whole state of one order with its fills. It shares its type code with the batch that
    ''' carries it, which reads it with its own factory.
    ''' </summary>
    Public Class MsgOrderUpdate : Inherits MsgOrderUpdateBase
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public ExchangeID As String = ""
        Public ExchangeOrderID As String = ""
        Public Tag As String = ""
        Public BuySell As BuySell
        Public PriceType As PriceType
        Public TimeType As TimeType
        Public OpenClose As OpenClose
        Public CurrentVolume As Integer
        Public CurrentLimitTicks As Integer
        Public CurrentStopTicks As Integer
        Public CurrentMaxShow As Integer
        Public NewVolume As Integer
        Public NewLimitTicks As Integer
        Public NewStopTicks As Integer
        Public NewMaxShow As Integer
        Public WorkingVolume As Integer
        Public TotalFillVolume As Integer
        Public TrailTicks As Integer
        Public TrailRevisionInterval As Integer
        Public TrailRevisionChange As Integer
        Public ActivationType As ActivationType
        Public ActivationValue As String = ""
        Public Status As OrderStatus
        Public StatusDetail As String = ""
        Public Change As OrderChange
        Public ResponsePending As ResponsePending
        Public OrderLink As OrderLink
        Public OrdersLinked As String = ""
        Public AccountNumber As String = ""
        Public CTI As CTI
        Public Origin As Origin
        Public AccountCode As AccountCode
        Public BillingFee As BillingFee
        Public MemberAllocation As String = ""
        Public TraderAllocation As String = ""
        Public CustomerReference As String = ""
        Public OmnibusAccount As String = ""
        Public ExchangeLoginID As String = ""
        Public ExchangeLocation As String = ""
        Public ExecutingLoginID As String = ""
        Public PrimaryUser As PrimaryUserType
        Public UserID As String = ""
        Public UserName As String = ""
        Public RoutingUserID As String = ""
        Public RoutingUserName As String = ""
        Public UserAddress As String = ""
        Public SessionID As String = ""
        Public AppID As String = ""
        Public AppName As String = ""
        Public ExchangeSvr As String = ""
        Public AccountSvr As String = ""
        Public UserSvr As String = ""
        Public FirstExchangeTag As Long
        Public LastExchangeTag As Long
        Public SubmitTime As Date
        Public Time As Date
        Public ExchangeTime As Date
        Public TradeDate As Date
        Public ReadOnly Trades As New List(Of Trade)
        Public ReadOnly TradeLegs As New List(Of TradeLeg)
        Public Sub New()
            MyBase.New(MessageType.OrderUpdate, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ExchangeOrderID, ""))
            poWriter.Write(If(Tag, ""))
            poWriter.Write(CInt(BuySell))
            poWriter.Write(CInt(PriceType))
            poWriter.Write(CInt(TimeType))
            poWriter.Write(CInt(OpenClose))
            poWriter.Write(CurrentVolume)
            poWriter.Write(CurrentLimitTicks)
            poWriter.Write(CurrentStopTicks)
            poWriter.Write(CurrentMaxShow)
            poWriter.Write(NewVolume)
            poWriter.Write(NewLimitTicks)
            poWriter.Write(NewStopTicks)
            poWriter.Write(NewMaxShow)
            poWriter.Write(WorkingVolume)
            poWriter.Write(TotalFillVolume)
            poWriter.Write(TrailTicks)
            poWriter.Write(TrailRevisionInterval)
            poWriter.Write(TrailRevisionChange)
            poWriter.Write(CInt(ActivationType))
            poWriter.Write(If(ActivationValue, ""))
            poWriter.Write(CInt(Status))
            poWriter.Write(If(StatusDetail, ""))
            poWriter.Write(CInt(Change))
            poWriter.Write(CInt(ResponsePending))
            poWriter.Write(CInt(OrderLink))
            poWriter.Write(If(OrdersLinked, ""))
            poWriter.Write(If(AccountNumber, ""))
            poWriter.Write(CInt(CTI))
            poWriter.Write(CInt(Origin))
            poWriter.Write(CInt(AccountCode))
            poWriter.Write(CInt(BillingFee))
            poWriter.Write(If(MemberAllocation, ""))
            poWriter.Write(If(TraderAllocation, ""))
            poWriter.Write(If(CustomerReference, ""))
            poWriter.Write(If(OmnibusAccount, ""))
            poWriter.Write(If(ExchangeLoginID, ""))
            poWriter.Write(If(ExchangeLocation, ""))
            poWriter.Write(If(ExecutingLoginID, ""))
            poWriter.Write(CInt(PrimaryUser))
            poWriter.Write(If(UserID, ""))
            poWriter.Write(If(UserName, ""))
            poWriter.Write(If(RoutingUserID, ""))
            poWriter.Write(If(RoutingUserName, ""))
            poWriter.Write(If(UserAddress, ""))
            poWriter.Write(If(SessionID, ""))
            poWriter.Write(If(AppID, ""))
            poWriter.Write(If(AppName, ""))
            poWriter.Write(If(ExchangeSvr, ""))
            poWriter.Write(If(AccountSvr, ""))
            poWriter.Write(If(UserSvr, ""))
            poWriter.Write(FirstExchangeTag)
            poWriter.Write(LastExchangeTag)
            poWriter.Write(SubmitTime.Ticks)
            poWriter.Write(Time.Ticks)
            poWriter.Write(ExchangeTime.Ticks)
            poWriter.Write(TradeDate.Ticks)
            poWriter.Write(Trades.Count)
            For Each loItem As Trade In Trades
                loItem.Write(poWriter)
            Next
            poWriter.Write(TradeLegs.Count)
            For Each loItem As TradeLeg In TradeLegs
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            ExchangeID = poReader.ReadString
            ExchangeOrderID = poReader.ReadString
            Tag = poReader.ReadString
            BuySell = CType(poReader.ReadInt32, BuySell)
            PriceType = CType(poReader.ReadInt32, PriceType)
            TimeType = CType(poReader.ReadInt32, TimeType)
            OpenClose = CType(poReader.ReadInt32, OpenClose)
            CurrentVolume = poReader.ReadInt32
            CurrentLimitTicks = poReader.ReadInt32
            CurrentStopTicks = poReader.ReadInt32
            CurrentMaxShow = poReader.ReadInt32
            NewVolume = poReader.ReadInt32
            NewLimitTicks = poReader.ReadInt32
            NewStopTicks = poReader.ReadInt32
            NewMaxShow = poReader.ReadInt32
            WorkingVolume = poReader.ReadInt32
            TotalFillVolume = poReader.ReadInt32
            TrailTicks = poReader.ReadInt32
            TrailRevisionInterval = poReader.ReadInt32
            TrailRevisionChange = poReader.ReadInt32
            ActivationType = CType(poReader.ReadInt32, ActivationType)
            ActivationValue = poReader.ReadString
            Status = CType(poReader.ReadInt32, OrderStatus)
            StatusDetail = poReader.ReadString
            Change = CType(poReader.ReadInt32, OrderChange)
            ResponsePending = CType(poReader.ReadInt32, ResponsePending)
            OrderLink = CType(poReader.ReadInt32, OrderLink)
            OrdersLinked = poReader.ReadString
            AccountNumber = poReader.ReadString
            CTI = CType(poReader.ReadInt32, CTI)
            Origin = CType(poReader.ReadInt32, Origin)
            AccountCode = CType(poReader.ReadInt32, AccountCode)
            BillingFee = CType(poReader.ReadInt32, BillingFee)
            MemberAllocation = poReader.ReadString
            TraderAllocation = poReader.ReadString
            CustomerReference = poReader.ReadString
            OmnibusAccount = poReader.ReadString
            ExchangeLoginID = poReader.ReadString
            ExchangeLocation = poReader.ReadString
            ExecutingLoginID = poReader.ReadString
            PrimaryUser = CType(poReader.ReadInt32, PrimaryUserType)
            UserID = poReader.ReadString
            UserName = poReader.ReadString
            RoutingUserID = poReader.ReadString
            RoutingUserName = poReader.ReadString
            UserAddress = poReader.ReadString
            SessionID = poReader.ReadString
            AppID = poReader.ReadString
            AppName = poReader.ReadString
            ExchangeSvr = poReader.ReadString
            AccountSvr = poReader.ReadString
            UserSvr = poReader.ReadString
            FirstExchangeTag = poReader.ReadInt64
            LastExchangeTag = poReader.ReadInt64
            SubmitTime = New Date(poReader.ReadInt64)
            Time = New Date(poReader.ReadInt64)
            ExchangeTime = New Date(poReader.ReadInt64)
            TradeDate = New Date(poReader.ReadInt64)
            Trades.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Trade
                loItem.Read(poReader)
                Trades.Add(loItem)
            Next
            TradeLegs.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New TradeLeg
                loItem.Read(poReader)
                TradeLegs.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One fill.
        ''' </summary>
        Public Class Trade
            Public Volume As Integer
            Public Ticks As Integer
            Public ResidualVolume As Integer
            Public Time As Date
            Public ExchangeTradeID As String = ""
            Public ExchangeTime As Date
            Public ContraTrader As String = ""
            Public ContraBroker As String = ""
            Public TradeDate As Date
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(Volume)
                poWriter.Write(Ticks)
                poWriter.Write(ResidualVolume)
                poWriter.Write(Time.Ticks)
                poWriter.Write(If(ExchangeTradeID, ""))
                poWriter.Write(ExchangeTime.Ticks)
                poWriter.Write(If(ContraTrader, ""))
                poWriter.Write(If(ContraBroker, ""))
                poWriter.Write(TradeDate.Ticks)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                Volume = poReader.ReadInt32
                Ticks = poReader.ReadInt32
                ResidualVolume = poReader.ReadInt32
                Time = New Date(poReader.ReadInt64)
                ExchangeTradeID = poReader.ReadString
                ExchangeTime = New Date(poReader.ReadInt64)
                ContraTrader = poReader.ReadString
                ContraBroker = poReader.ReadString
                TradeDate = New Date(poReader.ReadInt64)
            End Sub
        End Class
        ''' <summary>
        ''' One fill of a strategy leg.
        ''' </summary>
        Public Class TradeLeg
            Public LegIndex As Integer
            Public Volume As Integer
            Public Ticks As Integer
            Public ResidualVolume As Integer
            Public Time As Date
            Public ExchangeTradeID As String = ""
            Public ExchangeTime As Date
            Public ContraTrader As String = ""
            Public ContraBroker As String = ""
            Public TradeDate As Date
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(LegIndex)
                poWriter.Write(Volume)
                poWriter.Write(Ticks)
                poWriter.Write(ResidualVolume)
                poWriter.Write(Time.Ticks)
                poWriter.Write(If(ExchangeTradeID, ""))
                poWriter.Write(ExchangeTime.Ticks)
                poWriter.Write(If(ContraTrader, ""))
                poWriter.Write(If(ContraBroker, ""))
                poWriter.Write(TradeDate.Ticks)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                LegIndex = poReader.ReadInt32
                Volume = poReader.ReadInt32
                Ticks = poReader.ReadInt32
                ResidualVolume = poReader.ReadInt32
                Time = New Date(poReader.ReadInt64)
                ExchangeTradeID = poReader.ReadString
                ExchangeTime = New Date(poReader.ReadInt64)
                ContraTrader = poReader.ReadString
                ContraBroker = poReader.ReadString
                TradeDate = New Date(poReader.ReadInt64)
            End Sub
        End Class
    End Class
End Namespace
