Namespace Messages
    ''' <summary>
    ''' A submission for servers older than 4.0.10, which do not know MsgOrderSubmission2. It
    ''' carries the same fields under the old type code.
    ''' </summary>
    Public Class MsgOrderSubmission : Inherits MsgOrderSubmission2
        Public Sub New()
            MyBase.New(MessageType.OrderSubmission)
        End Sub
        Public Sub New(ByVal poMessage As MsgOrderSubmission2)
            Me.New()
            Bytes = poMessage.Bytes
        End Sub
    End Class
End Namespace
