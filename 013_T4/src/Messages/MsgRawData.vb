Namespace Messages
    ''' <summary>
    ''' Bytes sent or received as they are, with no framing; the raw connections carry only this.
    ''' </summary>
    Public Class MsgRawData : Inherits Message
        Public Data As Byte()
        Public Sub New()
            MyBase.New(MessageType.Raw, MessageCategory.Misc)
            Data = New Byte() {}
        End Sub
        Public Sub New(ByVal pbData As Byte())
            Me.New()
            Data = pbData
        End Sub
        Public Sub New(ByVal psText As String)
            Me.New(System.Text.Encoding.UTF8.GetBytes(psText))
        End Sub
        ''' <summary>
        ''' Data read as UTF-8 text.
        ''' </summary>
        Public ReadOnly Property Text() As String
            Get
                Return System.Text.Encoding.UTF8.GetString(Data)
            End Get
        End Property
        Protected Overrides Function BuildMessageBytes() As Byte()
            Return Data
        End Function
        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Data = pbData
        End Sub
    End Class
End Namespace
