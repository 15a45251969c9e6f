Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Sent by a side that is about to close the connection, so the other side expects the
    ''' disconnect. Host queues one locally as Disconnected, with the connection in TagData1 and the
    ''' reason in TagData2.
    ''' </summary>
    Public Class MsgDisconnecting : Inherits Message
        Public Sub New()
            MyBase.New(MessageType.Disconnect, MessageCategory.System)
        End Sub
    End Class
End Namespace
