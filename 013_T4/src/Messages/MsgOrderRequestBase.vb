Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A request on orders of one account and market, made for the user named here.
    ''' </summary>
    Public MustInherit Class MsgOrderRequestBase : Inherits Message
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public ExchangeID As String = ""
        Public Time As Date
        Public ExchangeLoginID As String = ""
        Public ExchangeLocation As String = ""
        Public PrimaryUser As PrimaryUserType
        Public UserID As String = ""
        Public UserName As String = ""
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
            MyBase.New(penType, penCategory)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(If(ExchangeLoginID, ""))
            poWriter.Write(If(ExchangeLocation, ""))
            poWriter.Write(CInt(PrimaryUser))
            poWriter.Write(If(UserID, ""))
            poWriter.Write(If(UserName, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            ExchangeID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            ExchangeLoginID = poReader.ReadString
            ExchangeLocation = poReader.ReadString
            PrimaryUser = CType(poReader.ReadInt32, PrimaryUserType)
            UserID = poReader.ReadString
            UserName = poReader.ReadString
        End Sub
    End Class
End Namespace
