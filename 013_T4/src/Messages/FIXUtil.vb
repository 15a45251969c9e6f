Namespace Messages
    ''' <summary>
    ''' Helpers of the FIX gateway connections, which frame messages as FIX text.
    ''' </summary>
    Public Class FIXUtil
        Public Enum FixMessageVersion
            FIX42
            FIX44
        End Enum
        ''' <summary>
        ''' The FIX MsgType (tag 35) of a message type. None of this program's messages has a FIX
        ''' form, so every type gives "", which the connections treat as "do not send".
        ''' </summary>
        Public Shared Function MsgTypeToFIX(ByVal penType As MessageType) As String
            Return ""
        End Function
        ''' <summary>
        ''' The FIX CheckSum (tag 10): the sum of the ASCII bytes modulo 256 as three digits.
        ''' </summary>
        Public Shared Function CalcChecksum(ByVal psMessage As String) As String
            Dim liSum As Integer = 0
            For Each lbByte As Byte In System.Text.Encoding.ASCII.GetBytes(psMessage)
                liSum += lbByte
            Next
            Return (liSum Mod 256).ToString("000")
        End Function
    End Class
End Namespace
