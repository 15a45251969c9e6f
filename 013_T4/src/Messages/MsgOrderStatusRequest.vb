Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks the exchange for the status of orders of one account and market.
    ''' </summary>
    Public Class MsgOrderStatusRequest : Inherits Message
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public ExchangeID As String = ""
        Public Time As Date
        Public ExchangeLoginID As String = ""
        Public ExchangeLocation As String = ""
        Public PrimaryUser As PrimaryUserType
        Public UserID As String = ""
        Public UserName As String = ""
        Public ReadOnly Orders As New List(Of Order)
        Public Sub New()
            MyBase.New(MessageType.OrderStatusRequest, MessageCategory.OrderData)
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
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(If(ExchangeLoginID, ""))
            poWriter.Write(If(ExchangeLocation, ""))
            poWriter.Write(CInt(PrimaryUser))
            poWriter.Write(If(UserID, ""))
            poWriter.Write(If(UserName, ""))
            poWriter.Write(Orders.Count)
            For Each loItem As Order In Orders
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            ExchangeID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            ExchangeLoginID = poReader.ReadString
            ExchangeLocation = poReader.ReadString
            PrimaryUser = CType(poReader.ReadInt32, PrimaryUserType)
            UserID = poReader.ReadString
            UserName = poReader.ReadString
            Orders.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Order
                loItem.Read(poReader)
                Orders.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One order to ask about.
        ''' </summary>
        Public Class Order
            Public UniqueID As String = ""
            Public ExchangeOrderID As String = ""
            Public Tag As String = ""
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(UniqueID, ""))
                poWriter.Write(If(ExchangeOrderID, ""))
                poWriter.Write(If(Tag, ""))
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                UniqueID = poReader.ReadString
                ExchangeOrderID = poReader.ReadString
                Tag = poReader.ReadString
            End Sub
        End Class
    End Class
End Namespace
