Imports System.Reflection

''' <summary>
''' Undefined is -1, so zero means Immediate. Triggered variants 7 to 10 are their base plus 4:
''' AtOrAfterTime 3 goes to 7, and OnMarketMode 6 goes to 10. Queue 11 and TriggeredQueue 12 do
''' not follow this offset.
''' </summary>
<ObfuscationAttribute(Feature:="renaming", Exclude:=True)> _
Public Enum ActivationType
 Undefined = -1  'not an order activation option when saved in database; only valid in a search sense
 Immediate = 0
 Hold = 1     'basic hold (not a GTC -- a "good for session" order that kicks out of all markets at end of the prevailing session)
 Triggered = 2 'order kicks out until market price is at or 1 tick-size away from the order activation trigger price, at which point it hits the market
 AtOrAfterTime = 3  'include a field for an activation date/time; if order is modified without an earlier time definition, time becomes current time, immediate active
 AtOrAboveTradeTicks = 4 
 AtOrBelowTradeTicks = 5 
 OnMarketMode = 6 'basic GTC -- don't include a field for a market close date/time; order just rests and hits the market when specified market action occurs
 TriggeredAtOrAfterTime = 7 ' triggered until after date/time
 TriggeredAtOrAboveTradeTicks = 8 
 TriggeredAtOrBelowTradeTicks = 9 
 TriggeredOnMarketMode = 10
 Queue = 11 'Join the queue instead of buy best bid
 TriggeredQueue = 12 'triggered until should enter the BBO
 PitFilledQueue = 13 'for when we buy the best bid and the order is pit filled
 None = Immediate
 actNone = Immediate
 Unknown = Undefined
 Available = Hold
 LinkedAvailable = Triggered
End Enum
