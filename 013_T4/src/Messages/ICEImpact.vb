Namespace Messages
    ''' <summary>
    ''' Helpers of the ICE gateway connections, which frame each message behind a one-character
    ''' type code.
    ''' </summary>
    Public Class ICEImpact
        Public Enum MessageVersion
            Version1
        End Enum
        ''' <summary>
        ''' The ICE type code of a message type. None of this program's messages has an ICE form, so
        ''' every type gives String.Empty, which the connections treat as "do not send".
        ''' </summary>
        Public Shared Function GetICEMessageTypeCodeFromMessageType(ByVal penType As MessageType, ByVal penVersion As MessageVersion) As String
            Return String.Empty
        End Function
    End Class
End Namespace
