' Side codes: Buy is +1, Sell is -1, and Undefined and Unknown are 0.
Imports System.Reflection

<ObfuscationAttribute(Feature:="renaming", Exclude:=True)> _
 Public Enum BuySell
  Undefined = 0
  Buy = 1
  Sell = -1
  Unknown = Undefined
 End Enum
