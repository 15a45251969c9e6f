Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Submits new orders for one account and market. Linked orders share OrdersLinked.
    ''' </summary>
    Public Class MsgOrderSubmission2 : Inherits MsgOrderRequestBase
        Public OrdersLinked As String = ""
        Public OrderLink As OrderLink
        Public AccountNumber As String = ""
        Public CTI As CTI
        Public Origin As Origin
        Public AccountCode As AccountCode
        Public BillingFee As BillingFee
        Public MemberAllocation As String = ""
        Public TraderAllocation As String = ""
        Public CustomerReference As String = ""
        Public OmnibusAccount As String = ""
        Public ReadOnly Orders As New List(Of Order)
        Public Sub New()
            MyBase.New(MessageType.OrderSubmission2, MessageCategory.OrderData)
        End Sub
        Protected Sub New(ByVal penType As MessageType)
            MyBase.New(penType, MessageCategory.OrderData)
        End Sub
        ''' <summary>
        ''' Adds an empty order to the message and returns it for the caller to fill.
        ''' </summary>
        Public Function Add() As Order
            Dim loOrder As New Order
            Orders.Add(loOrder)
            Return loOrder
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(If(OrdersLinked, ""))
            poWriter.Write(CInt(OrderLink))
            poWriter.Write(If(AccountNumber, ""))
            poWriter.Write(CInt(CTI))
            poWriter.Write(CInt(Origin))
            poWriter.Write(CInt(AccountCode))
            poWriter.Write(CInt(BillingFee))
            poWriter.Write(If(MemberAllocation, ""))
            poWriter.Write(If(TraderAllocation, ""))
            poWriter.Write(If(CustomerReference, ""))
            poWriter.Write(If(OmnibusAccount, ""))
            poWriter.Write(Orders.Count)
            For Each loItem As Order In Orders
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            OrdersLinked = poReader.ReadString
            OrderLink = CType(poReader.ReadInt32, OrderLink)
            AccountNumber = poReader.ReadString
            CTI = CType(poReader.ReadInt32, CTI)
            Origin = CType(poReader.ReadInt32, Origin)
            AccountCode = CType(poReader.ReadInt32, AccountCode)
            BillingFee = CType(poReader.ReadInt32, BillingFee)
            MemberAllocation = poReader.ReadString
            TraderAllocation = poReader.ReadString
            CustomerReference = poReader.ReadString
            OmnibusAccount = poReader.ReadString
            Orders.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Order
                loItem.Read(poReader)
                Orders.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One new order.
        ''' </summary>
        Public Class Order
            Public UniqueID As String = ""
            Public ExchangeOrderID As String = ""
            Public Tag As String = ""
            Public BuySell As BuySell
            Public PriceType As PriceType
            Public TimeType As TimeType
            Public Volume As Integer
            Public LimitTicks As Integer
            Public StopTicks As Integer
            Public TrailTicks As Integer
            Public TrailRevisionInterval As Integer
            Public TrailRevisionChange As Integer
            Public OpenClose As OpenClose
            Public ActivationType As ActivationType
            Public ActivationValue As String = ""
            Public MaxShow As Integer
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(UniqueID, ""))
                poWriter.Write(If(ExchangeOrderID, ""))
                poWriter.Write(If(Tag, ""))
                poWriter.Write(CInt(BuySell))
                poWriter.Write(CInt(PriceType))
                poWriter.Write(CInt(TimeType))
                poWriter.Write(Volume)
                poWriter.Write(LimitTicks)
                poWriter.Write(StopTicks)
                poWriter.Write(TrailTicks)
                poWriter.Write(TrailRevisionInterval)
                poWriter.Write(TrailRevisionChange)
                poWriter.Write(CInt(OpenClose))
                poWriter.Write(CInt(ActivationType))
                poWriter.Write(If(ActivationValue, ""))
                poWriter.Write(MaxShow)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                UniqueID = poReader.ReadString
                ExchangeOrderID = poReader.ReadString
                Tag = poReader.ReadString
                BuySell = CType(poReader.ReadInt32, BuySell)
                PriceType = CType(poReader.ReadInt32, PriceType)
                TimeType = CType(poReader.ReadInt32, TimeType)
                Volume = poReader.ReadInt32
                LimitTicks = poReader.ReadInt32
                StopTicks = poReader.ReadInt32
                TrailTicks = poReader.ReadInt32
                TrailRevisionInterval = poReader.ReadInt32
                TrailRevisionChange = poReader.ReadInt32
                OpenClose = CType(poReader.ReadInt32, OpenClose)
                ActivationType = CType(poReader.ReadInt32, ActivationType)
                ActivationValue = poReader.ReadString
                MaxShow = poReader.ReadInt32
            End Sub
        End Class
    End Class
End Namespace
