' Auto-pull scope codes: 0 for none, 1 for account, 2 for user.
Imports System.Reflection

<ObfuscationAttribute(Feature:="renaming", Exclude:=True)> _
Public Enum AutoPullType
 None = 0
 Account = 1
 User = 2
End Enum
