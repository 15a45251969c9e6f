' Integer enumerations of market, user and pricing attributes; several add alias names that share
' an earlier member's value, and System.ComponentModel supplies ModelType's Description display
' text.
Imports System.ComponentModel

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum PrimaryUserType As Integer
    Primary
    Secondary
    SecondaryApplied
    SecondaryNotApplied
    ''' <summary>
    ''' These aliases keep Primary at 0 and Secondary at 1 and add no new values.
    ''' </summary>
    primPrimaryUser = Primary
    primAlternateUser = Secondary
End Enum

Public Enum SyntheticCalculation As Integer
    Add
    Divide
    Nob
End Enum

Public Enum SyntheticPricing As Integer
    Ticks
    [Decimal]
    ThirtySeconds
    Cash
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum StrikeConversionMethod As Integer
    ''' <summary>
    ''' With NoConversion at -1, ToTicksFromDisplay becomes 0, the value an unassigned field holds.
    ''' </summary>
    NoConversion = -1
    ToTicksFromDisplay
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum ImpliedPriceType As Integer
    All
    ExchangeMatched
    None
End Enum

Public Enum ImpliedPricingType
    ExchangeDefined
    ExchangeDefinedAndImplyOthers
    ImplyAll
    SpreadsAndImplyOthers
    ImplyAllOver3MonthsOut
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OptionPayoutType As Integer
    Undefined
    Fixed
    Variable
    Linear
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum ModelType As Integer
    <Description("")>
    Undefined
    <Description("CRR Binomial")>
    [CRRBinomial]
    <Description("")>
    [Black]
    <Description("Black Scholes Merton")>
    [BlackScholes]
    <Description("")>
    [GarmanKohlhagen]
    <Description("American Approximation")>
    [WhaleyQuadratic]
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum Origin As Integer
    Undefined
    Customer
    NonCustomer
    OtherMembers
    FloorBrokers
    PostingNone
    PostingManual
    PostingAutomatic
    PostingGiveUp
    PostingAutoAndActAuthorisation
    PostingManualAndActAuthorisation
    Principal
    MarketMaker
    ''' <summary>
    ''' Aliases of Undefined (0) and Customer (1); they do not extend the count beyond MarketMaker
    ''' at 12.
    ''' </summary>
    Unknown = Undefined
    orgDerivative = Customer
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum PeriodCode As Integer
    ''' <summary>
    ''' Counting from Undefined at 0 puts Open at 5.
    ''' </summary>
    Undefined = 0
    Intraday
    Daily
    Weekly
    Monthly
    Open
End Enum

Public Enum Sequence As Integer
    None = 0
    Always = -2
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum PortStatus As Integer
    Unknown
    OK
    [Error]
End Enum

Public Enum ThreeState As Integer
    ''' <summary>
    ''' True and False match the integers VB gives CInt(True) and CInt(False), so a converted
    ''' Boolean lands on its member; NotSpecified takes 1.
    ''' </summary>
    [True] = -1
    [False] = 0
    NotSpecified = 1
End Enum
