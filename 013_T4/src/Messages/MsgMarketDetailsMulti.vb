Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The markets that match a filter, one MsgMarketDetails each.
    ''' </summary>
    Public Class MsgMarketDetailsMulti : Inherits MessageArray
        Public FilterID As String = ""
        Public Sub New()
            MyBase.New(MessageType.MARKET_DETAILS_MULTI, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(FilterID, ""))
            MyBase.WriteFields(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            FilterID = poReader.ReadString
            MyBase.ReadFields(poReader)
        End Sub
    End Class
End Namespace
