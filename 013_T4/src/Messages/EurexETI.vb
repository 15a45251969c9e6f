Namespace Messages
    ''' <summary>
    ''' Helpers of the Eurex gateway connection, which frames each message with a template number.
    ''' </summary>
    Public Class EurexETI
        ''' <summary>
        ''' The template number of a message type. None of this program's messages has an Eurex
        ''' template, so every type gives 0.
        ''' </summary>
        Public Shared Function GetTemplateForMessageType(ByVal penType As MessageType) As Integer
            Return 0
        End Function
    End Class
End Namespace
