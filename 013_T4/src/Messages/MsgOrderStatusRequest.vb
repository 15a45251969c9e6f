Namespace Messages
    ''' <summary>
    ''' Asks the exchange for the status of orders of one account and market. It names its orders
    ''' as a pull does.
    ''' </summary>
    Public Class MsgOrderStatusRequest : Inherits MsgOrderPull2
        Public Sub New()
            MyBase.New(MessageType.OrderStatusRequest)
        End Sub
    End Class
End Namespace
