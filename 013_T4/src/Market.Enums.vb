''' <summary>
''' Integer codes for a market's trading status, whether it is real or synthetic, and its flags;
''' MarketMode ends with alias names that repeat earlier values.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum MarketMode As Integer
    Undefined
    PreOpen
    Open
    RestrictedOpen
    PreClosed
    Closed
    Suspended
    Halted
    Failed
    PreCross
    Cross
    Expired
    [Rejected] 'possible simulated?
    Unavailable 'possible simulated
    NoPermission 'user not permissioned: down or delayed data when should be live
    None = Undefined
    Null = Undefined
    Traded = Open
    Settlement = PreClosed
    NegotiatedTrades = RestrictedOpen
    Restricted = RestrictedOpen
    Lockout = PreClosed
    Pause = Suspended
    Outage = Halted
    Offline = Failed
    Random = PreCross
    AuctionOrder = Cross
    Reference = Expired
    Timeout = [Rejected]
    NotAvailable = NoPermission
    ''' <summary>
    ''' ServerDown takes the next number after NoPermission (14), so it is the only distinct value
    ''' in this alias block.
    ''' </summary>
    ServerDown = 15
End Enum

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum MarketType As Integer
    Real
    Synthetic
End Enum

''' <summary>
''' Values run 0, 1, 2 rather than as bits, so Fast Or PriceLimitsEnabled gives 3, which names no
''' member.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum MarketFlags As Integer
    Undefined
    Fast
    PriceLimitsEnabled
End Enum
