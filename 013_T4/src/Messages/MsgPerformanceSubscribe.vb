Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks the server to stream performance figures to a monitor.
    ''' </summary>
    Public Class MsgPerformanceSubscribe : Inherits Message
        Public Sub New()
            MyBase.New(MessageType.PerformanceSubscribe, MessageCategory.Misc)
        End Sub
    End Class
End Namespace
