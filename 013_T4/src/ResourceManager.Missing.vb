Imports System.ComponentModel
Imports System.Reflection

Partial Public Class ResourceManager

	''' <summary>
	''' A strategy type shows as its Description, such as "Calendar Spreads"; a type with an empty
	''' Description shows as its name.
	''' </summary>
	Public Shared Function GetResourceEnumString(ByVal strategytype As StrategyType) As String
		For Each oField As FieldInfo In GetType(StrategyType).GetFields(BindingFlags.Public Or BindingFlags.Static)
			Dim oDescription As DescriptionAttribute = CType(Attribute.GetCustomAttribute(oField, GetType(DescriptionAttribute)), DescriptionAttribute)
			If oField.GetValue(Nothing).Equals(strategytype) AndAlso oDescription IsNot Nothing AndAlso oDescription.Description <> "" Then
				Return GetResourceString(oDescription.Description)
			End If
		Next
		Return GetResourceString(strategytype.ToString)
	End Function

End Class
