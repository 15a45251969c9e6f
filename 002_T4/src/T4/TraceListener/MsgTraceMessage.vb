' A trace entry with text fields, a time and a sequence number. It serializes as six
' length-prefixed UTF-8 strings with the time's ticks between them, in a fixed order. The XML form
' escapes every value so it can sit inside attribute quotes.
Imports System.IO
Namespace T4.TraceListener
    Class MsgTraceMessage : Inherits Message
        ''' <summary>
        ''' The strings start as "" because BinaryWriter throws when asked to write a Nothing
        ''' string.
        ''' </summary>
        Public MessageID As String = ""
        Public MachineName As String = ""
        Public TraceFile As String = ""
        Public Time As DateTime
        Public Thread As String = ""
        ''' <summary>
        ''' Inside this class, the name Message refers to this field rather than to the base type.
        ''' </summary>
        Public Message As String = ""
        Public Category As String = ""
        ''' <summary>
        ''' TraceFile writes this value as its s attribute.
        ''' </summary>
        Public Sequence As Long = 0
        Public Sub New()
            MyBase.New(MessageType.TraceMessage, MessageCategory.Misc)
        End Sub
        'Build the data array.
        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim loStream As New MemoryStream
            Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)
            loWriter.Write(MessageID)       'String.
            loWriter.Write(MachineName)     'String.
            loWriter.Write(TraceFile)       'String.
            ' Ticks keep the full time value but not its DateTimeKind.
            loWriter.Write(Time.Ticks)      'Int64.
            loWriter.Write(Thread)          'String.
            loWriter.Write(Message)         'String.
            loWriter.Write(Category)        'String.
            Return loStream.ToArray
        End Function
        'Build the XML array.
        Protected Overrides Function BuildMessageXML() As String
            Return String.Format("<{0} MessageID=""{1}"" MachineName=""{2}"" TraceFile=""{3}"" Time=""{4}"" Thread=""{5}"" Message=""{6}"" Category=""{7}""></{8}>", Me.MessageType.ToString, System.Security.SecurityElement.Escape(MessageID), System.Security.SecurityElement.Escape(MachineName), System.Security.SecurityElement.Escape(TraceFile), System.Security.SecurityElement.Escape(Time.ToString), System.Security.SecurityElement.Escape(Thread), System.Security.SecurityElement.Escape(Message), System.Security.SecurityElement.Escape(Category), Me.MessageType.ToString)
        End Function
    End Class
End Namespace
