Imports System.Reflection

''' <summary>
''' Disabled is 0, so an unset field reads as Disabled.
''' </summary>
<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum AccountEnabled
	Disabled		 ' = false (default)
	Enabled		  ' = true (BookAccount only)
	BackOfficeOnly   ' = true (UserAccount only, force all users to Disabled)
End Enum
