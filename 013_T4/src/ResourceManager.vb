' Looks up localized strings in the T4.T4Definitions resources of the executing assembly, with
' fallbacks so a missing key usually yields the key itself, or a given alternative, instead of
' Nothing. In wildcard mode the nested WildCardTranslation cuts bracketed tokens out of the key.
' It translates each token, looks up the remaining key with "[]" placeholders and writes the token
' values back into the result. A further overload adds an ellipsis, colon or parentheses to the
' result. The class also builds a cached list of the few cultures the application offers.
Imports System.Reflection
Imports System.Resources
Imports System.Globalization
Public Class ResourceManager
	''' <summary>
	''' Holds a key whose bracketed segments, such as "Filled [12] of [Buy]", are tokens to be
	''' translated or kept separately from the surrounding text.
	''' </summary>
	Private Class WildCardTranslation
		Private mstrWildCardResName As String = ""
		Public Sub New(ByVal pstrWildCardResName As String)
			mstrWildCardResName = pstrWildCardResName
		End Sub
		ReadOnly Property WildCardResName As String
			Get
				Return mstrWildCardResName
			End Get
		End Property
		''' <summary>
		''' For "Filled [12] of [Buy]" the loop gives sResName "Filled [] of []" and the tokens "12"
		''' and the translation of "Buy". The base string "X [] Y []" splits into 3 pieces, which
		''' match the 2 tokens, and yields "X [12] Y [translated]".
		''' </summary>
		Public Function GetTranslation(Optional ByVal suppresswarning As Boolean = False) As String
			Dim sTranslation As String = ""
			Try
				Dim bTokenFound As Boolean = False
				Dim sToken As String = ""
				Dim sResName As String = ""
				Dim aTokens As New ArrayList
				For Each [cChar] As Char In mstrWildCardResName
					If [cChar] = "[" Then
						' A second "[" before any "]" moves the pending text into the name as
						' literal text and starts a new token, so "a[b[c]" gives the name "a[b[]"
						' with the token "c".
						If bTokenFound Then
							sResName &= sToken
							sToken = ""
						Else
							bTokenFound = True
						End If
					End If
					If bTokenFound Then sToken &= [cChar] Else sResName &= [cChar]
					If [cChar] = "]" Then
						If bTokenFound Then
							bTokenFound = False
							' The text between the brackets is the key. Numeric keys are kept
							' verbatim, and other keys are looked up without wildcards, so tokens
							' do not nest.
							Dim sKey As String = Mid(sToken, 2, sToken.Length - 2)
							If IsNumeric(sKey) Then
								aTokens.Add(sKey)
							Else
								aTokens.Add(GetResourceString(sKey, False, suppresswarning))
							End If
							sResName &= "[]"
							sToken = ""
						End If
					End If
				Next
				' An unterminated token such as "[abc" at the end is kept as literal text of the
				' name.
				If sToken <> "" Then
					sResName &= sToken
					sToken = ""
				End If
				Dim sBaseResourceString As String = GetResourceString(sResName, False, suppresswarning)
				Dim aTranslations As String() = Split(sBaseResourceString, "[]")
				' Values are substituted only when the placeholder count equals the token count;
				' otherwise the base string, "[]" markers included, is returned unchanged. A
				' missing base key comes back as sResName itself, so its markers still get filled.
				If aTokens.Count > 0 AndAlso aTranslations.Length - 1 = aTokens.Count Then
					Dim sFormat As String = ""
					For i As Integer = 0 To aTranslations.Length - 1
						aTranslations(i) = aTranslations(i).Replace("{", "{{").Replace("}", "}}")
						If i = aTranslations.Length - 1 Then
							sFormat &= aTranslations(i)
						Else
							sFormat &= aTranslations(i) & "[{" & i & "}]"
						End If
					Next
					' The ArrayList is copied to a String array so that String.Format receives the
					' values as separate arguments and not as a single object.
					Dim aTokenValues(aTokens.Count - 1) As String
					aTokens.CopyTo(aTokenValues)
					' Braces in the translated text are doubled above, so String.Format keeps them
					' as literal text.
					sTranslation = String.Format(sFormat, aTokenValues)
				Else
					sTranslation = sBaseResourceString
				End If
			Catch e As Exception
				' On any failure the untranslated key, brackets included, is returned.
				sTranslation = mstrWildCardResName
				Trace.WriteLine("WildCardTranslation::Translate Error: " & e.ToString, "Warning")
			End Try
			Return sTranslation
		End Function
	End Class
	''' <summary>
	''' The name is fully qualified because this class hides System.Resources.ResourceManager.
	''' </summary>
	Private Shared moResourceManager As New System.Resources.ResourceManager("T4.T4Definitions", System.Reflection.Assembly.GetExecutingAssembly)
	Private Shared mbTraceMissingResourceString As Boolean
	''' <summary>
	''' Used as a set of keys already reported missing; only the keys matter.
	''' </summary>
	Private Shared moTracedStrings As Dictionary(Of String, String)
	Private Shared moSupportedCultures As HashArrayList = Nothing

	Shared Sub New()
		moTracedStrings = New Dictionary(Of String, String)
		Dim sTraceMissingResourceStrings As String = System.Configuration.ConfigurationManager.AppSettings("TraceMissingResourceStrings")
		' A missing, empty or non-Boolean setting leaves missing-key tracing off.
		If String.IsNullOrEmpty(sTraceMissingResourceStrings) OrElse Not Boolean.TryParse(sTraceMissingResourceStrings, mbTraceMissingResourceString) Then
			mbTraceMissingResourceString = False
		End If
	End Sub
	''' <summary>
	''' The enum overloads look up the member name, so a member named Buy uses the key "Buy".
	''' </summary>
	Public Shared Function GetResourceEnumString(ByVal orderchange As OrderChange) As String
		Return GetResourceString(orderchange.ToString)
	End Function
	Public Shared Function GetResourceEnumString(ByVal orderlink As OrderLink) As String
		Return GetResourceString(orderlink.ToString)
	End Function
	Public Shared Function GetResourceEnumString(ByVal buysell As BuySell) As String
		Return GetResourceString(buysell.ToString)
	End Function
	Public Shared Function GetResourceEnumString(ByVal orderstatus As OrderStatus) As String
		Return GetResourceString(orderstatus.ToString)
	End Function
	Public Shared Function GetResourceEnumString(ByVal contracttype As ContractType) As String
		Return GetResourceString(contracttype.ToString)
	End Function
	Public Shared Function GetResourceEnumString(ByVal mode As MarketMode) As String
		Return GetResourceString(mode.ToString)
	End Function
	Public Shared Function GetResourceEnumString(ByVal pricetype As PriceType) As String
		Return GetResourceString(pricetype.ToString)
	End Function

	Public Shared Function GetResourceString(ByVal resname As String, ByVal wildcards As Boolean, ByVal suppresswarning As Boolean) As String
		Return GetResourceString(resname, wildcards, suppresswarning, Nothing)
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal wildcards As Boolean, ByVal suppresswarning As Boolean, ByVal alternatetext As String) As String
		Dim sResource As String = ""
		Try
			' A blank or whitespace-only key returns "" without any lookup or trace.
			If Trim(resname) = "" Then Return sResource

			' Angle brackets are looked up in their entity form, so the resource file must store
			' such keys as "&lt;" and "&gt;". They are restored afterwards so that traces and the
			' fallback show the original key.
			resname = Replace(resname, "<", "&lt;")
			resname = Replace(resname, ">", "&gt;")
			If wildcards Then
				Dim oTrans As New WildCardTranslation(resname)
				sResource = oTrans.GetTranslation(suppresswarning)
			Else
				sResource = moResourceManager.GetString(resname)
			End If

			resname = Replace(resname, "&lt;", "<")
			resname = Replace(resname, "&gt;", ">")

			If sResource Is Nothing Then
				' The key is recorded even when tracing is off, so with tracing on each missing
				' key is written at most once per process. Suppressed lookups record nothing.
				If Not suppresswarning AndAlso Not moTracedStrings.ContainsKey(resname) Then
					If mbTraceMissingResourceString Then
						Trace.WriteLine(String.Format("ResourceManager::getResourceString: Resource string not found: '{0}', {1}", resname, Environment.StackTrace), "Warning")
					End If
					moTracedStrings(resname) = resname
				End If
				' An empty alternative counts as none, and the key is returned instead.
				If Not String.IsNullOrEmpty(alternatetext) Then
					Return alternatetext
				Else
					Return resname
				End If
			Else
				Return sResource
			End If
		Catch e As Exception
			' An exception gives "" and not the key, unlike a plain miss.
			Trace.WriteLine(String.Format("ResourceManager::getResourceString: Error reading resource file '{0}'. {1}", resname, e.ToString), "Warning")
			Return ""
		End Try
	End Function
	Public Shared Function GetResourceString(ByVal resname As String) As String
		Return GetResourceString(resname, False)
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal wildcards As Boolean) As String
		Return GetResourceString(resname, wildcards, False, Nothing)
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal alternatetext As String) As String
		Return GetResourceString(resname, False, False, alternatetext)
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal wildcards As Boolean, ByVal alternatetext As String) As String
		Return GetResourceString(resname, wildcards, False, alternatetext)
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal format As ResourceStringFormatType, ByVal wildcards As Boolean) As String
		Return GetResourceString(resname, format, wildcards, Nothing)
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal format As ResourceStringFormatType, ByVal wildcards As Boolean, ByVal alternatetext As String) As String
		Dim sResource As String = ""
		Dim sSuffix As String = ""
		Dim sPrefix As String = ""
		Try
			Select Case True
				' Select Case True takes only the first matching flag: Ellipsis beats Colon, which
				' beats Parentheses, so Ellipsis Or Colon gives "...".
				Case (format And ResourceStringFormatType.Ellipsis) = ResourceStringFormatType.Ellipsis
					sSuffix = "..."
				Case (format And ResourceStringFormatType.Colon) = ResourceStringFormatType.Colon
					sSuffix = ":"
				Case (format And ResourceStringFormatType.Parentheses) = ResourceStringFormatType.Parentheses
					sPrefix = "("
					sSuffix = ")"
			End Select
			sResource = GetResourceString(resname, wildcards, alternatetext)
			' This runs after the lookup but before the prefix and suffix are added, so "A&B"
			' becomes "A&&B" and the added punctuation is untouched.
			If (format And ResourceStringFormatType.PreserveAmpersand) = ResourceStringFormatType.PreserveAmpersand Then
				sResource = Replace(sResource, "&", "&&")
			End If
			' A blank result returns the bare key with no prefix or suffix. This path traces on
			' every call, without the once-per-key set.
			If Trim(sResource) <> "" Then
				Return String.Format("{0}{1}{2}", sPrefix, sResource, sSuffix)
			Else
				If mbTraceMissingResourceString Then
					Trace.WriteLine(String.Format("ResourceManager::getResourceString: Resource string not found: '{0}', {1}", resname, Environment.StackTrace), "Warning")
				End If
				Return resname
			End If
		Catch e As Exception
			Trace.WriteLine(String.Format("ResourceManager::getResourceString: Error reading resource file '{0}'. {1}", resname, e.ToString), "Warning")
			'indicate failure to retrieve resource string
			Return resname
		End Try
	End Function
	Public Shared Function GetResourceString(ByVal resname As String, ByVal format As ResourceStringFormatType) As String
		Return GetResourceString(resname, format, False, Nothing)
	End Function
	''' <summary>
	''' Only installed cultures named en-US, zh-CN, ja-JP or ru-RU are kept, keyed by culture name.
	''' Errors are traced, and whatever was collected so far is returned.
	''' </summary>
	Private Shared Function GetSupportedCultures() As HashArrayList
		Dim ahoSupportedCultures As New HashArrayList
		Try
			Dim acis As CultureInfo() = CultureInfo.GetCultures(CultureTypes.InstalledWin32Cultures)
			Dim ci As CultureInfo
			For Each ci In acis
				' The native name is cut at its first "(", so "English (United States)" becomes
				' "English", which is then wrapped as "(English)".
				Dim sNativeName As String = Trim(Split(ci.NativeName, "(")(0))
				Dim oCultureItem As CultureItem = Nothing
				Select Case ci.Name
					Case "en-US"
						'put "(English)" after other languages
						sNativeName = String.Format("({0})", sNativeName)
						oCultureItem = New CultureItem(ci, sNativeName)
					Case "zh-CN", "ja-JP", "ru-RU"
						'English equivalent is included in name
						oCultureItem = New CultureItem(ci, sNativeName)
				End Select
				If oCultureItem IsNot Nothing Then
					ahoSupportedCultures.Add(oCultureItem, oCultureItem.CultureInfo.Name)
				End If
			Next
		Catch e As Exception
			Trace.WriteLine("ResourceManager::GetSupportedCultures Error: " & e.ToString, "Error")
		End Try
		Return ahoSupportedCultures
	End Function
	Public Shared ReadOnly Property SupportedCultures As HashArrayList
		Get
			Try
				' The list is built once on first read and cached, even when GetSupportedCultures
				' returns only part of it after an error.
				If moSupportedCultures Is Nothing Then
					moSupportedCultures = GetSupportedCultures()
				End If
			Catch e As Exception
				Trace.WriteLine("ResourceManager::SupportedCultures Error: " & e.ToString, "Error")
			End Try
			Return moSupportedCultures
		End Get
	End Property
	''' <summary>
	''' Matching is by culture name, such as "ja-JP". A Nothing argument raises an exception, which
	''' is traced and reported as unsupported.
	''' </summary>
	Public Shared Function IsSupportedCulture(ByVal cultureInfo As CultureInfo) As Boolean
		Dim bIsSupportedCulture As Boolean = False
		Try
			Dim ahoSupportedCultures As HashArrayList = SupportedCultures
			If ahoSupportedCultures.Contains(cultureInfo.Name) Then
				bIsSupportedCulture = True
			End If
		Catch e As Exception
			Trace.WriteLine("ResourceManager::GetSupportedCultures Error: " & e.ToString, "Error")
		End Try
		Return bIsSupportedCulture
	End Function
End Class
