Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The items of an order update batch. UniqueID names the order.
    ''' </summary>
    Public MustInherit Class MsgOrderUpdateBase : Inherits Message
        Public UniqueID As String = ""
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
            MyBase.New(penType, penCategory)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UniqueID, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UniqueID = poReader.ReadString
        End Sub
    End Class
End Namespace
