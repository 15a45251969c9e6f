Namespace Messages
    ''' <summary>
    ''' A revision for servers older than 4.0.10, with the fields of MsgOrderRevision2 under the old
    ''' type code.
    ''' </summary>
    Public Class MsgOrderRevision : Inherits MsgOrderRevision2
        Public Sub New()
            MyBase.New(MessageType.OrderRevise)
        End Sub
        Public Sub New(ByVal poMessage As MsgOrderRevision2)
            Me.New()
            Bytes = poMessage.Bytes
        End Sub
    End Class
End Namespace
