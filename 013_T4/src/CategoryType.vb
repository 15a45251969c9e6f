''' <summary>
''' Values are explicit; Unknown 0 is the default of an unset field.
''' </summary>
Public Enum CategoryType
 Unknown = 0
 Currency = 1
 InterestRate = 2
 FXCurrency = 3     ' same as Currency category except also add FX contracts
 SSF = 4
End Enum
