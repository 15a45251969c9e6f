' Lists trading strategy kinds, each carrying a System.ComponentModel Description with display
' text. Members are numbered implicitly from Any = -1, with one explicit jump at ThreeWay, and the
' trailing members are aliases for earlier values.
Imports System.ComponentModel

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum StrategyType As Integer
    ''' <summary>
    ''' Any is -1, so None, the first counted member, is 0, which is also the default of an
    ''' unassigned StrategyType field.
    ''' </summary>
    <Description("")> [Any] = -1
    <Description("Outrights")> [None]
    <Description("Calendar Spreads")> [CalendarSpread]
    <Description("Reduced Tick Calendar Spreads")> [RTCalendarSpread]
    <Description("Inter Contract Spreads")> [InterContractSpread]
    <Description("Butterflies")> [Butterfly]
    <Description("Condors")> [Condor]
    <Description("Double Butterfly")> [DoubleButterfly]
    <Description("Horizontal")> [Horizontal]
    <Description("Bundle")> [Bundle]
    <Description("Month vs. Pack")> [MonthVsPack]
    <Description("Pack")> [Pack]
    <Description("Pack Spread")> [PackSpread]
    <Description("Pack Butterfly")> [PackButterfly]
    <Description("Bundle Spread")> [BundleSpread]
    <Description("Strip")> [Strip]
    <Description("Crack")> [Crack]
    <Description("Treasury Spreads")> [TreasurySpread]
    <Description("Crush")> [Crush]
    ''' <summary>
    ''' Counting on from None = 0 makes Crush 17; setting ThreeWay to 19 leaves 18 unnamed and puts
    ''' ThreeWayStraddleVsCall at 20, running through Diagonal at 40.
    ''' </summary>
    <Description("ThreeWay")> [ThreeWay] = 19 ' aka SmileButterfly aka FridayThreeWay
    <Description("ThreeWayStraddleVsCall")> [ThreeWayStraddleVsCall]
    <Description("ThreeWayStraddleVsPut")> [ThreeWayStraddleVsPut]
    <Description("Box")> [Box]
    <Description("XmasTree")> [XmasTree]
    <Description("ConditionalCurve")> [ConditionalCurve]
    <Description("Double")> [Double]
    <Description("HorizontalStraddle")> [HorizontalStraddle]
    <Description("IronCondor")> [IronCondor]
    <Description("Ratio1x2")> [Ratio1x2]
    <Description("Ratio1x3")> [Ratio1x3]
    <Description("Ratio2x3")> [Ratio2x3]
    <Description("RiskReversal")> [RiskReversal]
    <Description("StraddleStrip")> [StraddleStrip]
    <Description("Straddle")> [Straddle]
    <Description("Strangle")> [Strangle]
    <Description("Vertical")> [Vertical]
    <Description("JellyRoll")> [JellyRoll]
    <Description("IronButterfly")> [IronButterfly]
    <Description("Guts")> [Guts]
    <Description("Generic")> [Generic]
    <Description("Diagonal")> [Diagonal]

    ''' <summary>
    ''' The Covered members continue the count from 41 (CoveredThreeWay) to 67 (CoveredOption);
    ''' inserting a member anywhere above shifts every later value.
    ''' </summary>
    <Description("")> [CoveredThreeWay]
    <Description("")> [CoveredThreeWayStraddleVsCall]
    <Description("")> [CoveredThreeWayStraddleVsPut]
    <Description("")> [CoveredBox]
    <Description("")> [CoveredXmasTree]
    <Description("")> [CoveredConditionalCurve]
    <Description("")> [CoveredDouble]
    <Description("")> [CoveredHorizontalStraddle]
    <Description("")> [CoveredIronCondor]
    <Description("")> [CoveredRatio1x2]
    <Description("")> [CoveredRatio1x3]
    <Description("")> [CoveredRatio2x3]
    <Description("")> [CoveredRiskReversal]
    <Description("")> [CoveredStraddleStrip]
    <Description("")> [CoveredStraddle]
    <Description("")> [CoveredStrangle]
    <Description("")> [CoveredVertical]
    <Description("")> [CoveredJellyRoll]
    <Description("")> [CoveredIronButterfly]
    <Description("")> [CoveredGuts]
    <Description("")> [CoveredGeneric]
    <Description("")> [CoveredDiagonal]
    <Description("")> [CoveredButterfly]
    <Description("")> [CoveredCondor]
    <Description("")> [CoveredHorizontal]
    <Description("")> [CoveredStrip]
    <Description("")> [CoveredOption]
    ''' <summary>
    ''' BalancedStrip, UnbalancedStrip and InterContractStrip take 68, 69 and 70.
    ''' </summary>
    <Description("BalancedStrip")> [BalancedStrip]
    <Description("UnbalancedStrip")> [UnbalancedStrip]
    <Description("InterContractStrip")> [InterContractStrip]
    ''' <summary>
    ''' These aliases add no values: Outright and Benchmark equal None (0), Unset equals Any (-1)
    ''' and stgSpread equals CalendarSpread (1), so converting such a value to text may yield either
    ''' name.
    ''' </summary>
    Outright = None
    Benchmark = None
    Unset = [Any]
    stgSpread = CalendarSpread
End Enum
