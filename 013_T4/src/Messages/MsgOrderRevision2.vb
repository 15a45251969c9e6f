Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Revises orders of one account and market.
    ''' </summary>
    Public Class MsgOrderRevision2 : Inherits MsgOrderRequestBase
        Public ReadOnly Orders As New List(Of Order)
        Public Sub New()
            MyBase.New(MessageType.OrderRevision2, MessageCategory.OrderData)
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
        ''' One revision. RevisionType holds bits for a changed volume (1), limit (2) and stop (3).
        ''' </summary>
        Public Class Order
            Public UniqueID As String = ""
            Public ExchangeOrderID As String = ""
            Public Tag As String = ""
            Public Volume As Integer
            Public LimitTicks As Integer
            Public StopTicks As Integer
            Public TrailTicks As Integer
            Public TrailRevisionInterval As Integer
            Public TrailRevisionChange As Integer
            Public MaxShow As Integer
            Public RevisionType As Integer
            Public ActivationValue As String = ""
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(UniqueID, ""))
                poWriter.Write(If(ExchangeOrderID, ""))
                poWriter.Write(If(Tag, ""))
                poWriter.Write(Volume)
                poWriter.Write(LimitTicks)
                poWriter.Write(StopTicks)
                poWriter.Write(TrailTicks)
                poWriter.Write(TrailRevisionInterval)
                poWriter.Write(TrailRevisionChange)
                poWriter.Write(MaxShow)
                poWriter.Write(RevisionType)
                poWriter.Write(If(ActivationValue, ""))
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                UniqueID = poReader.ReadString
                ExchangeOrderID = poReader.ReadString
                Tag = poReader.ReadString
                Volume = poReader.ReadInt32
                LimitTicks = poReader.ReadInt32
                StopTicks = poReader.ReadInt32
                TrailTicks = poReader.ReadInt32
                TrailRevisionInterval = poReader.ReadInt32
                TrailRevisionChange = poReader.ReadInt32
                MaxShow = poReader.ReadInt32
                RevisionType = poReader.ReadInt32
                ActivationValue = poReader.ReadString
            End Sub
        End Class
    End Class
End Namespace
