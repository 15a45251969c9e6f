Imports System.Reflection

''' <summary>
''' Values are implicit from Undefined 0, e.g. GiveUpG1 is 6 and Customer is 21. Inserting a
''' member shifts every later number.
''' </summary>
<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum AccountCode
	Undefined = 0
	None
	GiveUpToSingleFirm
	GiveUpToMultipleFirms
	MarketMaker
	AgentA1
	GiveUpG1        'NBBO G1 = Giveup to G1=Market maker's broker-dealer
	GiveUpG2        'NBBO G2 = Giveup to G2=Market makers affiliate that is a broker - dealer
	MarketMakerM1   'NBBO M1 = Market Maker's account under Market Maker's broker - dealer
	MarketMakerM2   'NBBO M2 = Market Maker's account under Market Maker's affiliate that is a broker-dealer
	ProprietaryP1   'NBBO P1 = Proprietary account for Market Maker's broker - dealer
	ProprietaryP2   'NBBO P2 = Proprietary account for Market Maker's affiliate that is a broker-dealer
	Segregated
	NonSegregated
	House
	Local
	''' <summary>
	''' Brackets are needed because Default is a keyword; the member name is still Default.
	''' </summary>
	[Default]
	Allocated
	Split
	Unassigned
	GasAssociate
	Customer
	'New Account app codes
	USCustomerFutures			' 0 = customer trade for a U.S.-resident's futures account
	''' <summary>
	''' USCustomerSwaps is 23 here; the trailing 0 to 3 notes are not these enum values.
	''' </summary>
	USCustomerSwaps				' 1 = customer trade for a "U.S."-resident's swaps account
	USCustomerFBOT				' 2 = customer trade for a FBOT that is not an Ultimate Parent Entity
	Firm						' 3 = trade for a foreign broker-dealer account or a CFTC-regulated swap dealer or SBS dealer for its own account or a foreign firm acting as principal for its own account
	MemberCustomerSegregatedAccount
	MemberHouseAccount
	MemberSIPCProtectedAccount
	UserProxyForTraderCustomerSegregatedAccount
	UserProxyForTraderHouseAccount
	UserProxyForTraderSIPCProtectedAccount
	NonMemberHouseAccount
	NonMemberSIPCProtectedAccount
	CustomerFloorBrokerWorkstation
	''' <summary>
	''' AgentA2 is 35 while AgentA1 is 5, so Agent codes are not contiguous.
	''' </summary>
	AgentA2
	AgentA3
	AgentA4
	AgentA5
	AgentA6
	AgentA7
	AgentA8
	AgentA9
	Unknown = Undefined
	accOmnibus = [Default]
End Enum
