Namespace Messages
    ''' <summary>
    ''' A pull for servers older than 4.0.10, with the fields of MsgOrderPull2 under the old type
    ''' code.
    ''' </summary>
    Public Class MsgOrderPull : Inherits MsgOrderPull2
        Public Sub New()
            MyBase.New(MessageType.OrderPull)
        End Sub
        Public Sub New(ByVal poMessage As MsgOrderPull2)
            Me.New()
            Bytes = poMessage.Bytes
        End Sub
    End Class
End Namespace
