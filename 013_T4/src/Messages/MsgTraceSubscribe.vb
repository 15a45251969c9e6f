Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks the server to stream trace messages to a monitor.
    ''' </summary>
    Public Class MsgTraceSubscribe : Inherits Message
        Public Sub New()
            MyBase.New(MessageType.TraceSubscribe, MessageCategory.Misc)
        End Sub
    End Class
End Namespace
