Imports System.IO

Namespace Messages
    ''' <summary>
    ''' An account's balance, profit and margin.
    ''' </summary>
    Public Class MsgAccountUpdate2 : Inherits Message
        Public AccountID As String = ""
        Public Status As AccountStatus
        Public Balance As Double
        Public RPL As Double
        Public OvernightUPL As Double
        Public Margin As Double
        Public FeesAndCommissions As Double
        Public Sub New()
            MyBase.New(MessageType.AccountUpdate, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(CInt(Status))
            poWriter.Write(Balance)
            poWriter.Write(RPL)
            poWriter.Write(OvernightUPL)
            poWriter.Write(Margin)
            poWriter.Write(FeesAndCommissions)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            Status = CType(poReader.ReadInt32, AccountStatus)
            Balance = poReader.ReadDouble
            RPL = poReader.ReadDouble
            OvernightUPL = poReader.ReadDouble
            Margin = poReader.ReadDouble
            FeesAndCommissions = poReader.ReadDouble
        End Sub
    End Class
End Namespace
