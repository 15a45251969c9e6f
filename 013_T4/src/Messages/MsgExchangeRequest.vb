Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks for the exchange list.
    ''' </summary>
    Public Class MsgExchangeRequest : Inherits Message
        Public Sub New()
            MyBase.New(MessageType.ExchangeRequest, MessageCategory.Misc)
        End Sub
    End Class
End Namespace
