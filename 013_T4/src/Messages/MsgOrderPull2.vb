Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Pulls orders of one account and market.
    ''' </summary>
    Public Class MsgOrderPull2 : Inherits MsgOrderRequestBase
        Public ReadOnly Orders As New List(Of Order)
        Public Sub New()
            MyBase.New(MessageType.OrderPull2, MessageCategory.OrderData)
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
            poWriter.Write(Orders.Count)
            For Each loItem As Order In Orders
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            Orders.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Order
                loItem.Read(poReader)
                Orders.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One order to pull, or to ask the status of.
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
