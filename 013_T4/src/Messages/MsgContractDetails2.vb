Imports System.IO

Namespace Messages
    ''' <summary>
    ''' One contract with the contracts related to it.
    ''' </summary>
    Public Class MsgContractDetails2 : Inherits Message
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public Description As String = ""
        Public ContractType As ContractType
        Public Category As CategoryType
        Public Currency As String = ""
        Public Disabled As Boolean
        Public DayChangeTime As Date
        Public DayChangeTimeExceptions As String = ""
        Public YieldBasis As Integer
        Public YieldParValue As Double
        Public YieldPaymentsPerYear As Double
        Public YieldRate As Double
        Public YieldRedemption As Double
        Public YieldValueDenominator As Integer
        Public YieldYears As Integer
        Public ReadOnly Relations As New List(Of Relation)
        Public Sub New()
            MyBase.New(MessageType.MsgContractDetails2, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ContractID, ""))
            poWriter.Write(If(Description, ""))
            poWriter.Write(CInt(ContractType))
            poWriter.Write(CInt(Category))
            poWriter.Write(If(Currency, ""))
            poWriter.Write(Disabled)
            poWriter.Write(DayChangeTime.Ticks)
            poWriter.Write(If(DayChangeTimeExceptions, ""))
            poWriter.Write(YieldBasis)
            poWriter.Write(YieldParValue)
            poWriter.Write(YieldPaymentsPerYear)
            poWriter.Write(YieldRate)
            poWriter.Write(YieldRedemption)
            poWriter.Write(YieldValueDenominator)
            poWriter.Write(YieldYears)
            poWriter.Write(Relations.Count)
            For Each loItem As Relation In Relations
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            ExchangeID = poReader.ReadString
            ContractID = poReader.ReadString
            Description = poReader.ReadString
            ContractType = CType(poReader.ReadInt32, ContractType)
            Category = CType(poReader.ReadInt32, CategoryType)
            Currency = poReader.ReadString
            Disabled = poReader.ReadBoolean
            DayChangeTime = New Date(poReader.ReadInt64)
            DayChangeTimeExceptions = poReader.ReadString
            YieldBasis = poReader.ReadInt32
            YieldParValue = poReader.ReadDouble
            YieldPaymentsPerYear = poReader.ReadDouble
            YieldRate = poReader.ReadDouble
            YieldRedemption = poReader.ReadDouble
            YieldValueDenominator = poReader.ReadInt32
            YieldYears = poReader.ReadInt32
            Relations.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Relation
                loItem.Read(poReader)
                Relations.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' A related contract and the dates it applies.
        ''' </summary>
        Public Class Relation
            Public ExchangeID As String = ""
            Public ContractID As String = ""
            Public ContractType As ContractType
            Public Priority As Integer
            Public StartDate As Date
            Public EndDate As Date
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(ExchangeID, ""))
                poWriter.Write(If(ContractID, ""))
                poWriter.Write(CInt(ContractType))
                poWriter.Write(Priority)
                poWriter.Write(StartDate.Ticks)
                poWriter.Write(EndDate.Ticks)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                ExchangeID = poReader.ReadString
                ContractID = poReader.ReadString
                ContractType = CType(poReader.ReadInt32, ContractType)
                Priority = poReader.ReadInt32
                StartDate = New Date(poReader.ReadInt64)
                EndDate = New Date(poReader.ReadInt64)
            End Sub
        End Class
    End Class
End Namespace
