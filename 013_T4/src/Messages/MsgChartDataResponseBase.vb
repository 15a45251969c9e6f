Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A chart data response to the request of RequestID.
    ''' </summary>
    Public MustInherit Class MsgChartDataResponseBase : Inherits Message
        Public RequestID As String = ""
        Public Status As ChartRequestStatus
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
            MyBase.New(penType, penCategory)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(RequestID, ""))
            poWriter.Write(CInt(Status))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            RequestID = poReader.ReadString
            Status = CType(poReader.ReadInt32, ChartRequestStatus)
        End Sub
    End Class
End Namespace
