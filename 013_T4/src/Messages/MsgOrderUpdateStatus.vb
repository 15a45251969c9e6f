Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A change of an order's state, terms or pending request.
    ''' </summary>
    Public Class MsgOrderUpdateStatus : Inherits MsgOrderUpdateBase
        Public ExchangeOrderID As String = ""
        Public Tag As String = ""
        Public PriceType As PriceType
        Public TimeType As TimeType
        Public CurrentVolume As Integer
        Public CurrentLimitTicks As Integer
        Public CurrentStopTicks As Integer
        Public CurrentMaxShow As Integer
        Public NewVolume As Integer
        Public NewLimitTicks As Integer
        Public NewStopTicks As Integer
        Public NewMaxShow As Integer
        Public WorkingVolume As Integer
        Public TrailTicks As Integer
        Public ActivationType As ActivationType
        Public ActivationValue As String = ""
        Public Status As OrderStatus
        Public StatusDetail As String = ""
        Public Change As OrderChange
        Public ResponsePending As ResponsePending
        Public ExecutingLoginID As String = ""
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
        Public Time As Date
        Public ExchangeTime As Date
        Public Sub New()
            MyBase.New(MessageType.OrderStatus, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(If(ExchangeOrderID, ""))
            poWriter.Write(If(Tag, ""))
            poWriter.Write(CInt(PriceType))
            poWriter.Write(CInt(TimeType))
            poWriter.Write(CurrentVolume)
            poWriter.Write(CurrentLimitTicks)
            poWriter.Write(CurrentStopTicks)
            poWriter.Write(CurrentMaxShow)
            poWriter.Write(NewVolume)
            poWriter.Write(NewLimitTicks)
            poWriter.Write(NewStopTicks)
            poWriter.Write(NewMaxShow)
            poWriter.Write(WorkingVolume)
            poWriter.Write(TrailTicks)
            poWriter.Write(CInt(ActivationType))
            poWriter.Write(If(ActivationValue, ""))
            poWriter.Write(CInt(Status))
            poWriter.Write(If(StatusDetail, ""))
            poWriter.Write(CInt(Change))
            poWriter.Write(CInt(ResponsePending))
            poWriter.Write(If(ExecutingLoginID, ""))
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
            poWriter.Write(Time.Ticks)
            poWriter.Write(ExchangeTime.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            ExchangeOrderID = poReader.ReadString
            Tag = poReader.ReadString
            PriceType = CType(poReader.ReadInt32, PriceType)
            TimeType = CType(poReader.ReadInt32, TimeType)
            CurrentVolume = poReader.ReadInt32
            CurrentLimitTicks = poReader.ReadInt32
            CurrentStopTicks = poReader.ReadInt32
            CurrentMaxShow = poReader.ReadInt32
            NewVolume = poReader.ReadInt32
            NewLimitTicks = poReader.ReadInt32
            NewStopTicks = poReader.ReadInt32
            NewMaxShow = poReader.ReadInt32
            WorkingVolume = poReader.ReadInt32
            TrailTicks = poReader.ReadInt32
            ActivationType = CType(poReader.ReadInt32, ActivationType)
            ActivationValue = poReader.ReadString
            Status = CType(poReader.ReadInt32, OrderStatus)
            StatusDetail = poReader.ReadString
            Change = CType(poReader.ReadInt32, OrderChange)
            ResponsePending = CType(poReader.ReadInt32, ResponsePending)
            ExecutingLoginID = poReader.ReadString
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
            Time = New Date(poReader.ReadInt64)
            ExchangeTime = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
