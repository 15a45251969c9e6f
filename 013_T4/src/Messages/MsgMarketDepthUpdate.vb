Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Changed price levels of one side of a market's depth; volume 0 removes a level. For Each
    ''' gives the DepthItem entries.
    ''' </summary>
    Public Class MsgMarketDepthUpdate : Inherits Message
        Public MarketID As String = ""
        Public Time As Date
        Public Sequence As Long
        Public BuySell As BuySell
        Public Implied As Boolean
        Public ReadOnly Items As New List(Of DepthItem)
        Public Sub New()
            MyBase.New(MessageType.MARKET_DEPTH_UPDATE, MessageCategory.DepthData)
        End Sub
        Public Function GetEnumerator() As IEnumerator
            Return Items.GetEnumerator
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(Sequence)
            poWriter.Write(CInt(BuySell))
            poWriter.Write(Implied)
            poWriter.Write(Items.Count)
            For Each loItem As DepthItem In Items
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            Sequence = poReader.ReadInt64
            BuySell = CType(poReader.ReadInt32, BuySell)
            Implied = poReader.ReadBoolean
            Items.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New DepthItem
                loItem.Read(poReader)
                Items.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One changed price level.
        ''' </summary>
        Public Class DepthItem
            Public Ticks As Integer
            Public Volume As Integer
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(Ticks)
                poWriter.Write(Volume)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                Ticks = poReader.ReadInt32
                Volume = poReader.ReadInt32
            End Sub
        End Class
    End Class
End Namespace
