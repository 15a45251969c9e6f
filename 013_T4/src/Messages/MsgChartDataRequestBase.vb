Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A chart data request; the response carries its RequestID.
    ''' </summary>
    Public MustInherit Class MsgChartDataRequestBase : Inherits Message
        Public RequestID As String = ""
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
            MyBase.New(penType, penCategory)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(RequestID, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            RequestID = poReader.ReadString
        End Sub
    End Class
End Namespace
