Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Round-trip times of order submissions, in milliseconds, as seen by the client and by each
    ''' server handler.
    ''' </summary>
    Public Class MsgOrderPerformance3 : Inherits Message
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public ReadOnly Orders As New List(Of Order)
        Public Sub New()
            MyBase.New(MessageType.OrderPerformance, MessageCategory.OrderData)
        End Sub
        Public Sub Add(ByVal psUniqueID As String, ByVal piAPIDuration As Integer, ByVal piUHDuration As Integer, ByVal piAHDuration As Integer, ByVal piEHDuration As Integer)
            Dim loOrder As New Order
            loOrder.UniqueID = psUniqueID
            loOrder.APIDuration = piAPIDuration
            loOrder.UHDuration = piUHDuration
            loOrder.AHDuration = piAHDuration
            loOrder.EHDuration = piEHDuration
            Orders.Add(loOrder)
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As Order
            Get
                Return Orders(index)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return Orders.Count
            End Get
        End Property
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Orders.Count)
            For Each loItem As Order In Orders
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            Orders.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Order
                loItem.Read(poReader)
                Orders.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' The durations of one order.
        ''' </summary>
        Public Class Order
            Public UniqueID As String = ""
            Public APIDuration As Integer
            Public UHDuration As Integer
            Public AHDuration As Integer
            Public EHDuration As Integer
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(UniqueID, ""))
                poWriter.Write(APIDuration)
                poWriter.Write(UHDuration)
                poWriter.Write(AHDuration)
                poWriter.Write(EHDuration)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                UniqueID = poReader.ReadString
                APIDuration = poReader.ReadInt32
                UHDuration = poReader.ReadInt32
                AHDuration = poReader.ReadInt32
                EHDuration = poReader.ReadInt32
            End Sub
        End Class
    End Class
End Namespace
