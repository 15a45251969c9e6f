Imports System.Reflection

''' <summary>
''' Implicit values, NoSubscription 0 to TradeOnly 8; inserting a member renumbers all later
''' ones.
''' </summary>
<ObfuscationAttribute(Feature:="renaming", Exclude:=True)> _
Public Enum DepthBuffer
	NoSubscription
	SlowTrade
	SmartTrade
	SlowSmart
	Smart
	FastSmart
	All
	FastTrade
	TradeOnly ' used when only sales are consumed by depths that know them and blind sales are handled in a back-office only way
	None = NoSubscription
	NoDepth = NoSubscription
	Optimal = Smart
	Recent = SlowSmart
	Traded = FastTrade
	LocalTraded = SlowTrade
	LocalAll = FastSmart
	NegotiatedTrades = TradeOnly
	IncludeInvisible = SlowSmart
End Enum
