' Classifies a User-Agent header by case-insensitive substring matching. All three checks
' lower-case the input first and return False for Nothing or empty. Each check returns True at the
' first token found. The browser and bot checks are independent, so one string can satisfy both,
' and callers decide which takes precedence.
Imports System

Public Class WebUtil

	''' <summary>
	''' InStr returns a 1-based position, or 0 when the token is absent, so "&gt; 0" means present.
	''' Any one token suffices: "Mozilla/5.0 (compatible; Googlebot/2.1)" contains none of these and
	''' yields False.
	''' </summary>
	Public Shared Function IsUserAgentABrowser(ByVal psUserAgent As String) As Boolean

		If Not String.IsNullOrEmpty(psUserAgent) Then

			Dim lsUserAgent As String = psUserAgent.ToLower

			If InStr(lsUserAgent, "msie") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "firefox") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "safari") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "opera") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "chrome") > 0 Then
				Return True
			End If

		End If

		Return False

	End Function 'IsUserAgentABrowser()

	''' <summary>
	''' The same Googlebot string returns True here at the "google" test. Tokens match anywhere in
	''' the string, so order only decides which test fires first, never the result.
	''' </summary>
	Public Shared Function IsUserAgentABot(ByVal psUserAgent As String) As Boolean

		If Not String.IsNullOrEmpty(psUserAgent) Then

			Dim lsUserAgent As String = psUserAgent.ToLower

			If InStr(lsUserAgent, "webtestconnectionsvr") > 0 Then ' our own connection test tool, so only real hits are counted
				Return True
			End If

			'this first set are directly taken from www.robotstxt.org
			'from an Apache log
			If InStr(lsUserAgent, "altavista") > 0 Then
				Return True
			End If

			'from an Apache log
			If InStr(lsUserAgent, "excite") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "google") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "yahoo") > 0 Then
				Return True
			End If

			'add Microsoft
			If InStr(lsUserAgent, "msnbot") > 0 Then
				Return True
			End If

			'Chinese search engine
			If InStr(lsUserAgent, "sogou") > 0 Then
				Return True
			End If

			'Chinese search engine
			If InStr(lsUserAgent, "youdao") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "mj12bot") > 0 Then
				Return True
			End If

			'Ask
			If InStr(lsUserAgent, "ask.com") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "exabot") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "catchbot") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "yandex") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "gigabot") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "baidu") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "netcraft") > 0 Then
				Return True
			End If

			' Matches any client that identifies itself through a "java/" version token.
			If InStr(lsUserAgent, "java/") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "sosospide") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "betabot") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "comodo-certificates-spider") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "web link validator") > 0 Then
				Return True
			End If

			'these are from above site but generalized
			If InStr(lsUserAgent, "spider") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "crawl") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "slurp") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "archive") > 0 Then 'like the internet archive
				Return True
			End If

			' "bot/" and "bot." catch names ending in "bot" that are followed by a version slash
			' or a dot, without matching "bot" alone.
			If InStr(lsUserAgent, "bot/") > 0 Then
				Return True
			End If

			If InStr(lsUserAgent, "bot.") > 0 Then
				Return True
			End If

		End If

		Return False

	End Function 'IsUserAgentABot()

	''' <summary>
	''' Returns True when the header contains HTML comment or tag openers. Lower-casing lets
	''' "&lt;SCRIPT" match too.
	''' </summary>
	Public Shared Function CheckForScriptTags(ByVal psUserAgent As String) As Boolean

		If Not String.IsNullOrEmpty(psUserAgent) Then

			Dim lsUserAgent As String = psUserAgent.ToLower

			If lsUserAgent.Contains("<!--") Then
				Return True
			End If

			If lsUserAgent.Contains("-->") Then
				Return True
			End If

			' "</" flags any closing tag, whatever its name.
			If lsUserAgent.Contains("</") Then
				Return True
			End If

			If lsUserAgent.Contains("<script") Then
				Return True
			End If

			' "<a" also matches any tag whose name starts with "a", such as "<abbr".
			If lsUserAgent.Contains("<a") Then
				Return True
			End If

			If lsUserAgent.Contains("<iframe") Then
				Return True
			End If

			If lsUserAgent.Contains("<body") Then
				Return True
			End If

			If lsUserAgent.Contains("<img") Then
				Return True
			End If

		End If

		Return False

	End Function 'CheckForScriptTags()

End Class
