''' <summary>
''' Three-way exchange access: 0 no, 1 yes, 2 based on accounts.
''' </summary>
Public Enum ExchangePermission
	No = 0
	Yes = 1
	BasedOnAccounts = 2
End Enum
