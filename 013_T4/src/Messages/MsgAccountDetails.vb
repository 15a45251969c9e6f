Imports System.IO

Namespace Messages
    ''' <summary>
    ''' An account's settings and risk limits.
    ''' </summary>
    Public Class MsgAccountDetails : Inherits Message
        Public AccountID As String = ""
        Public Account As String = ""
        Public AccountName As String = ""
        Public DisplayName As String = ""
        Public Firm As String = ""
        Public Mode As AccountMode
        Public Enabled As AccountEnabled
        Public Deleted As Boolean
        Public OrderRouting As Boolean
        Public PreTradeDisabled As Boolean
        Public PositionRollover As Boolean
        Public PLRollover As Boolean
        Public MaxClipSize As Integer
        Public MaxPosition As Integer
        Public MaxAccountPosition As Integer
        Public StrategyMaxClipSize As Integer
        Public StrategyMaxPosition As Integer
        Public MinBalance As Double
        Public MarginPC As Integer
        Public OvernightMarginPC As Integer
        Public LossLimit As Double
        Public DayLossLimit As Double
        Public LossLimitPC As Integer
        Public WideMarket As Integer
        Public ActiveTimeStart As String = ""
        Public ActiveTimeStop As String = ""
        Public WarningThresholdPL As Integer
        Public WarningThresholdLossLimit As Integer
        Public WarningThresholdMargin As Integer
        Public Sub New()
            MyBase.New(MessageType.AccountDetails, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(Account, ""))
            poWriter.Write(If(AccountName, ""))
            poWriter.Write(If(DisplayName, ""))
            poWriter.Write(If(Firm, ""))
            poWriter.Write(CInt(Mode))
            poWriter.Write(CInt(Enabled))
            poWriter.Write(Deleted)
            poWriter.Write(OrderRouting)
            poWriter.Write(PreTradeDisabled)
            poWriter.Write(PositionRollover)
            poWriter.Write(PLRollover)
            poWriter.Write(MaxClipSize)
            poWriter.Write(MaxPosition)
            poWriter.Write(MaxAccountPosition)
            poWriter.Write(StrategyMaxClipSize)
            poWriter.Write(StrategyMaxPosition)
            poWriter.Write(MinBalance)
            poWriter.Write(MarginPC)
            poWriter.Write(OvernightMarginPC)
            poWriter.Write(LossLimit)
            poWriter.Write(DayLossLimit)
            poWriter.Write(LossLimitPC)
            poWriter.Write(WideMarket)
            poWriter.Write(If(ActiveTimeStart, ""))
            poWriter.Write(If(ActiveTimeStop, ""))
            poWriter.Write(WarningThresholdPL)
            poWriter.Write(WarningThresholdLossLimit)
            poWriter.Write(WarningThresholdMargin)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            Account = poReader.ReadString
            AccountName = poReader.ReadString
            DisplayName = poReader.ReadString
            Firm = poReader.ReadString
            Mode = CType(poReader.ReadInt32, AccountMode)
            Enabled = CType(poReader.ReadInt32, AccountEnabled)
            Deleted = poReader.ReadBoolean
            OrderRouting = poReader.ReadBoolean
            PreTradeDisabled = poReader.ReadBoolean
            PositionRollover = poReader.ReadBoolean
            PLRollover = poReader.ReadBoolean
            MaxClipSize = poReader.ReadInt32
            MaxPosition = poReader.ReadInt32
            MaxAccountPosition = poReader.ReadInt32
            StrategyMaxClipSize = poReader.ReadInt32
            StrategyMaxPosition = poReader.ReadInt32
            MinBalance = poReader.ReadDouble
            MarginPC = poReader.ReadInt32
            OvernightMarginPC = poReader.ReadInt32
            LossLimit = poReader.ReadDouble
            DayLossLimit = poReader.ReadDouble
            LossLimitPC = poReader.ReadInt32
            WideMarket = poReader.ReadInt32
            ActiveTimeStart = poReader.ReadString
            ActiveTimeStop = poReader.ReadString
            WarningThresholdPL = poReader.ReadInt32
            WarningThresholdLossLimit = poReader.ReadInt32
            WarningThresholdMargin = poReader.ReadInt32
        End Sub
    End Class
End Namespace
