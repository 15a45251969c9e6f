''' <summary>
''' Integer codes describing orders: how they are priced and timed, which request awaits a reply,
''' their status, the bit options of OrderType, where and how they were entered, how they link, and
''' which change an update reports. Most enums end with alias names equal to earlier values, and
''' names such as Market, Pull and RFQ recur across enums with different numbers.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum PriceType As Integer
    ''' <summary>
    ''' A zero or unset value is Market, not Undefined.
    ''' </summary>
    Undefined = -1
    Market
    Limit
    StopMarket
    StopLimit
    OvernightPosition
    Pit
    MarketIfTouched
    StopSameLimit
    Join
    Hit
    BackOfficePosition
    SyntheticMarket
    SyntheticLimit
    SyntheticStopMarket
    SyntheticStopLimit
    RFQ
    Flatten
    prtMarket = Market
    prtLimit = Limit
    prtStopMarket = StopMarket
    prtStopLimit = StopLimit
    ''' <summary>
    ''' Brackets are needed because Stop is a Visual Basic keyword; [Stop] is 2, the same as
    ''' StopMarket.
    ''' </summary>
    [Stop] = StopMarket
    prtStop = Limit
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum TimeType As Integer
    ''' <summary>
    ''' Normal is 0, so an unset TimeType is a day order; Day maps to 0, and GTC and both spellings
    ''' of GoodTillCancelled map to 2.
    ''' </summary>
    Undefined = -1
    Normal
    ImmediateAndCancel
    GoodTillCancelled
    CompleteVolume
    MarketOnOpen
    MarketOnClose
    Day = Normal
    GTC = GoodTillCancelled
    GoodTillCanceled = GoodTillCancelled
End Enum

''' <summary>
''' Names the request an order is waiting on; each prefixed or underscored alias maps to one of the
''' six values 0 to 5.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum ResponsePending As Integer
    None
    Submission
    Revision
    Pull
    Status
    NoChange
    rpndNone = None
    Idle = None
    rpndSubmit = Submission
    _InsertMarketOrder = Submission
    rpndRevise = Revision
    _ReviseOrder = Revision
    rpndPull = Pull
    _DeleteOrder = Pull
    rpndStatus = Status
    rpndChecked = NoChange
End Enum

''' <summary>
''' Pending, Received and Unsubmitted all equal None (0), so code cannot tell them apart; Filled is
''' 6, separate from Finished (2).
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OrderStatus As Integer
    None
    Working
    Finished
    Rejected
    Held
    NoChange
    stsInactive = None
    Unsubmitted = None
    Pending = None
    Received = None
    stsWorking = Working
    Open = Working
    stsWaiting = Held
    Suspended = Held
    stsFinished = Finished
    Closed = Finished
    Dead = Rejected
    Filled = 6
End Enum

''' <summary>
''' Each member is one bit, so values combine with Or: Limit Or ImmediateAndCancel is 2 + 32 = 34.
''' These numbers differ from PriceType and TimeType, where Market is 0 and Limit is 1, so do not
''' cast between them. Without a Flags attribute, ToString on a combined value gives the number. 2 ^
''' 31 would overflow Integer, so 2 ^ 30 is the highest usable bit.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OrderType As Integer
    None = 0
    Market = 2 ^ 0
    Limit = 2 ^ 1
    StopMarket = 2 ^ 2
    StopLimit = 2 ^ 3
    MarketOnOpen = 2 ^ 4
    ImmediateAndCancel = 2 ^ 5
    CompleteVolume = 2 ^ 6
    StatusRequest = 2 ^ 7
    StopSameLimit = 2 ^ 8
    GoodTillCancelled = 2 ^ 9
    MarketOnClose = 2 ^ 10
    MarketModeReliable = 2 ^ 11
    ImpliedMatching = 2 ^ 12
    MaxShow = 2 ^ 13
    NoQuotes = 2 ^ 14
    NoStrategyLegFills = 2 ^ 15
    NoDayOrders = 2 ^ 16
    RFQ = 2 ^ 17
    ''' <summary>
    ''' All eighteen bits together give 2 ^ 18 - 1 = 262143; test one with (value And
    ''' OrderType.Limit) &lt;&gt; 0. RFQ here is 131072, whereas PriceType.RFQ is 15.
    ''' </summary>
    IM = ImpliedMatching
End Enum

''' <summary>
''' Members after an explicit value count on from it. A name added inside the ladder group would
''' move ANTSOptionSheet off 32, while one added before StaticLadder leaves that group at 20.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OrderSource As Integer
    Unknown
    API
    WebTrader
    Mobile
    DataImport
    AccountHandler
    ''' <summary>
    ''' Values 6 to 19 are unassigned; this group starts at 20 and runs to ANTSOptionSheet at 32.
    ''' </summary>
    StaticLadder = 20
    ScrollingLadder
    CenteredLadder
    AutoRecenteredLadder
    Depth
    Quoteboard
    Optionboard
    AdvOptionboard
    Orderbook
    SpreadMatrix
    FIXAPI
    ClientSpreader
    ANTSOptionSheet
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OrderSourceMethod As Integer
    Unknown
    Click
    Prompt
    PriceConfirm
    OrderTicket
    KeyEntry
    OrderLoadBar
    ContractTicket
    QueuedOrderTicket
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OrderLink As Integer
    None
    OCO
    AutoOCO
    Spark
    ClientSynthetic
    Spark2
    Chain2
    Unknown = None
    OneCancelsOther = OCO
    IfThen = Chain2
    lnkOrdersLinkedByT4 = None
End Enum

''' <summary>
''' Submission, revision, pull and status requests each take a run of six values in the same order:
''' risk pass, risk fail, sent, failed, success, rejected. These runs start at 2, 8, 14 and 24.
''' Trade events (20 to 23) sit between the pull and status runs, and rollover, tag and pit-trade
''' results follow from 30.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum OrderChange As Integer
    None
    Failed
    SubmissionRiskSuccess
    SubmissionRiskRejected
    SubmissionSent
    SubmissionFailed
    SubmissionSuccess
    SubmissionRejected
    RevisionRiskSuccess
    RevisionRiskFailed
    RevisionSent
    RevisionFailed
    RevisionSuccess
    RevisionRejected
    PullRiskSuccess
    PullRiskFailed
    PullSent
    PullFailed
    PullSuccess
    PullRejected
    Trade
    TradeCompleted
    TradeBusted
    Handover
    StatusRequestRiskSuccess
    StatusRequestRiskFailed
    StatusRequestSent
    StatusRequestFailed
    StatusRequestSuccess
    StatusRequestRejected
    Rollover
    TagSuccess
    TagFailed
    AddPitTradeSuccess
    AddPitTradeFailed
    AddPitTradeRejected
    chgFailedRevision = RevisionFailed
    chgFailedPull = PullFailed
    NewArrival = SubmissionSent
    NewActive = SubmissionSuccess
    NewRiskReject = SubmissionRiskRejected
    NewFail = SubmissionFailed
    NewReject = SubmissionRejected
    RevisionAct = RevisionSuccess
    RevisionRisk = RevisionRiskFailed
    RevisionFail = RevisionFailed
    RevisionReject = RevisionRejected
    ''' <summary>
    ''' Pull here is 18 (PullSuccess), not ResponsePending.Pull (3), so qualify it with the enum
    ''' name.
    ''' </summary>
    Pull = PullSuccess
    PullFail = PullFailed
    PullReject = PullRejected
    TradeUpdate = Trade
End Enum

''' <summary>
''' Values are sequential, not bits, so one value names one revised field; MaximumShowVolume is 6.
''' </summary>
Public Enum RevisionType As Integer
    None
    Volume
    LimitTicks
    StopTicks
    TrailTicks
    ActivationValue
    MaximumShowVolume
End Enum
