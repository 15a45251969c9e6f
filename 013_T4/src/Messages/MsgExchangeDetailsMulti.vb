Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The whole exchange list, one MsgExchangeDetails2 per exchange.
    ''' </summary>
    Public Class MsgExchangeDetailsMulti : Inherits MessageArray
        Public Sub New()
            MyBase.New(MessageType.EXCHANGE_DETAILS_MULTI, MessageCategory.Misc)
        End Sub
    End Class
End Namespace
