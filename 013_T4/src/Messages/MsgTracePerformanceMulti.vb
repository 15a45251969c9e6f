Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The performance figures of several servers, one MsgTracePerformance each.
    ''' </summary>
    Public Class MsgTracePerformanceMulti : Inherits MessageArray
        Public Sub New()
            MyBase.New(MessageType.HostingMessage, MessageCategory.Misc)
        End Sub
    End Class
End Namespace
