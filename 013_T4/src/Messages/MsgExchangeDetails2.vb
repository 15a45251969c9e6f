Imports System.IO

Namespace Messages
    ''' <summary>
    ''' One exchange.
    ''' </summary>
    Public Class MsgExchangeDetails2 : Inherits Message
        Public ExchangeID As String = ""
        Public Description As String = ""
        Public ContractType As ContractType
        Public Disabled As Boolean
        Public HasPermission As Boolean
        Public HasChartPermission As Boolean
        Public Sub New()
            MyBase.New(MessageType.EXCHANGE_DETAILS, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(Description, ""))
            poWriter.Write(CInt(ContractType))
            poWriter.Write(Disabled)
            poWriter.Write(HasPermission)
            poWriter.Write(HasChartPermission)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            ExchangeID = poReader.ReadString
            Description = poReader.ReadString
            ContractType = CType(poReader.ReadInt32, ContractType)
            Disabled = poReader.ReadBoolean
            HasPermission = poReader.ReadBoolean
            HasChartPermission = poReader.ReadBoolean
        End Sub
    End Class
End Namespace
