''' <summary>
''' Works out which trading date a moment belongs to, using a daily change time plus a
''' semicolon-separated list of exceptions keyed by weekday or date. It also filters exchange and
''' contract IDs against configured include or exclude lists, and merges or compares market depth
''' subscription values. All members are shared and keep no state, so they can be called in any
''' order. GetNextTradeDateChange calls GetTradeDate and then reads the same exception list again.
''' The five-argument IsContractSupported chains IsExchangeSupported with the two-argument overload.
''' </summary>
Public Class MarketUtil

    ''' <summary>
    ''' Exception entries take the form Key=Value. Key is the current culture's short day name or a
    ''' yyyyMMdd date. Value is either a time that replaces the change time, or something starting
    ''' with N that marks a non-trading day. The change time is chosen for pdTime's own calendar
    ''' date. If pdTime is strictly later than it, the date moves forward one day, and N days are
    ''' then skipped. Example: change 17:00, exceptions Sat=N;Sun=N, pdTime Friday 18:30 rolls to
    ''' Saturday, which is then skipped twice to give Monday.
    ''' </summary>
    Public Shared Function GetTradeDate(ByVal pdDayChangeTime As Date, ByVal psDayChangeTimeExceptions As String, ByVal pdTime As Date) As Date
        ' Start with the passed in Time
        GetTradeDate = pdTime.Date
        Dim tdDayChangeTime As Date = pdDayChangeTime
        ' check exceptions to DayChangeTime
        Dim vsExceptionsArray() As String = psDayChangeTimeExceptions.Split(";")
        Dim vsOneException As String
        Dim vsExceptionInfo() As String

        Try
            ' check today's exceptions list for a date change
            For Each vsOneException In vsExceptionsArray
                vsExceptionInfo = vsOneException.Split("=")
                If vsExceptionInfo.Length = 2 Then
                    ' Only the first entry matching the date counts. A valid time replaces the
                    ' change time and ends the search. Any other value, such as N, also ends the
                    ' search but keeps pdDayChangeTime. Only the time-of-day part of the parsed
                    ' value is used.
                    If vsExceptionInfo(0) = String.Format("{0:ddd}", GetTradeDate) _
                    OrElse vsExceptionInfo(0) = String.Format("{0:yyyyMMdd}", GetTradeDate) Then
                        If IsDate(vsExceptionInfo(1)) Then
                            tdDayChangeTime = CDate(vsExceptionInfo(1))
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are written to the trace under the Error category, and the calculation
            ' carries on with the change time found so far.
            Trace.WriteLine(String.Format("MarketUtil::GetTradeDate Error calculating trade date for DayChangeTime: [{0}], Exceptions: [{1}], Time: {2}, Error: {3}", pdDayChangeTime, psDayChangeTimeExceptions, pdTime, ex.ToString()), "Error")
        End Try

        ' Start with tomorrow's date if a day change time has already gone
        If pdTime > pdTime.Date.Add(tdDayChangeTime.TimeOfDay) Then GetTradeDate = GetTradeDate.AddDays(1)

        ' check whether tomorrow is a non-trading day that should be skipped
        Dim vbChecking As Boolean = True
        ' The rollover test above is strictly greater, so a pdTime exactly at the change time
        ' stays on its own date. Each pass checks the current candidate date. If its first
        ' matching entry starts with N, the date advances one day and the whole list is scanned
        ' again, so runs of N days are skipped together.
        Try
            Do While vbChecking
                ' Cleared at the start of each pass, so the loop ends unless this pass moved the
                ' date.
                vbChecking = False
                ' check today's exceptions list for a date change
                For Each vsOneException In vsExceptionsArray
                    vsExceptionInfo = vsOneException.Split("=")
                    If vsExceptionInfo.Length = 2 Then
                        If vsExceptionInfo(0) = String.Format("{0:ddd}", GetTradeDate) _
                        OrElse vsExceptionInfo(0) = String.Format("{0:yyyyMMdd}", GetTradeDate) Then
                            ' A matching entry holding a time ends the scan and accepts the date
                            ' as a trading day.
                            If Left(vsExceptionInfo(1), 1) = "N" Then
                                ' If the day change time is N, then this isn't a trade date, so check the next day
                                GetTradeDate = GetTradeDate.AddDays(1)
                                vbChecking = True
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next
            Loop
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketUtil::GetTradeDate Error calculating trade date for DayChangeTime: [{0}], Exceptions: [{1}], Time: {2}, Error: {3}", pdDayChangeTime, psDayChangeTimeExceptions, pdTime, ex.ToString()), "Error")
        End Try

    End Function

    ''' <summary>
    ''' Returns the moment when the trade date that pdTime falls in ends. This is the trade date
    ''' from GetTradeDate joined to the change time that applies on that trade date, not on pdTime's
    ''' calendar date. Example: change 17:00, exceptions Sat=N;Sun=N;Mon=16:00, pdTime Friday 18:30
    ''' gives trade date Monday and returns Monday 16:00.
    ''' </summary>
    Public Shared Function GetNextTradeDateChange(ByVal pdDayChangeTime As Date, ByVal psDayChangeTimeExceptions As String, ByVal pdTime As Date) As Date
        Dim GetTradeDateChange As Date
        ' Start with the right date
        Dim GetTradeDate As Date = MarketUtil.GetTradeDate(pdDayChangeTime, psDayChangeTimeExceptions, pdTime)

        ' Get the next applicable date change
        GetTradeDateChange = pdDayChangeTime
        ' check exceptions to DayChangeTime
        Dim vsExceptionsArray() As String = psDayChangeTimeExceptions.Split(";")
        Dim vsOneException As String
        Dim vsExceptionInfo() As String

        Try
            ' check today's exceptions list for a date change
            For Each vsOneException In vsExceptionsArray
                vsExceptionInfo = vsOneException.Split("=")
                If vsExceptionInfo.Length = 2 Then
                    If vsExceptionInfo(0) = String.Format("{0:ddd}", GetTradeDate) _
                    OrElse vsExceptionInfo(0) = String.Format("{0:yyyyMMdd}", GetTradeDate) Then
                        If IsDate(vsExceptionInfo(1)) Then
                            GetTradeDateChange = CDate(vsExceptionInfo(1))
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketUtil::GetNextTradeDateChange Error calculating trade date for DayChangeTime: [{0}], Exceptions: [{1}], Time: {2}, Error: {3}", pdDayChangeTime, psDayChangeTimeExceptions, pdTime, ex.ToString()), "Error")
        End Try

        ' Date drops any time from the trade date before the change time's time of day is added.
        Return GetTradeDate.Date.Add(GetTradeDateChange.TimeOfDay)
    End Function

    ''' <summary>
    ''' An empty prefix accepts every ID. Otherwise the text before the first underscore, plus an
    ''' underscore, must equal the prefix exactly, or the result is False. Past that, an empty list
    ''' accepts everything, a list starting with '-' names exchanges to reject, and any other list
    ''' names exchanges to accept.
    ''' </summary>
    Public Shared Function IsExchangeSupported(ByVal psExchangeID As String, ByVal psSupportedExchangePrefix As String, ByVal psSupportedExchanges As String) As Boolean
        ' Element 0 is compared with the prefix. Element 1 is used for wildcard matching and the
        ' last element for list lookups; these are the same element when the ID has one
        ' underscore.
        Dim vsExcID() As String = Split(psExchangeID, "_")
        If psSupportedExchangePrefix = "" Then Return True
        If psSupportedExchangePrefix = vsExcID(vsExcID.GetLowerBound(0)) & "_" Then
            If psSupportedExchanges = "" Then Return True
            ' TrimStart removes every leading '-'. When the list contains '*', the whole remaining
            ' text becomes a single Like pattern tested against the second segment, rather than
            ' being split at commas.
            If psSupportedExchanges.StartsWith("-") Then
                ' with a leading '-' the list is a list of ones to ignore
                If psSupportedExchanges.Contains("*") Then
                    ' can't use InStr to compare if there are wildcards, use LIKE
                    Return Not (vsExcID(1) Like psSupportedExchanges.TrimStart("-"))
                Else
                    ' Wrapping both the list and the name in commas makes InStr match whole items
                    ' only, with case ignored and spaces removed from the list. Example: list
                    ' '-XYZ, QRS' with ID ABC_QRS searches ',XYZ,QRS,' for ',QRS,', finds it, and
                    ' returns False.
                    Return InStr("," & psSupportedExchanges.TrimStart("-").Replace(" ", "") & ",", _
                                 "," & vsExcID(vsExcID.GetUpperBound(0)) & ",", CompareMethod.Text) <= 0
                End If
            Else
                ' forced user-entered lists to upper case so we can do text comparisons and ignore case
                If psSupportedExchanges.Contains("*") Then
                    ' can't use InStr to compare if there are wildcards, use LIKE
                    Return vsExcID(1) Like psSupportedExchanges
                Else
                    ' Same whole-item lookup as the exclusion branch, but a hit means supported:
                    ' list 'XYZ,QRS' accepts ABC_QRS and rejects ABC_LMN.
                    Return InStr("," & psSupportedExchanges.Replace(" ", "") & ",", _
                             "," & vsExcID(vsExcID.GetUpperBound(0)) & ",", CompareMethod.Text) > 0
                End If
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' An empty list accepts every contract. An item matches either the whole ID, or any ID whose
    ''' first character it names when written as one character followed by '*'. Case is ignored and
    ''' spaces in the list are dropped, and a leading '-' turns the list into exclusions. Example:
    ''' list '-Q*, ABC' rejects QRZ through the wildcard and ABC exactly, but accepts XYZ.
    ''' </summary>
    Public Shared Function IsContractSupported(ByVal psContractID As String, ByVal psSupportedContracts As String) As Boolean
        If psSupportedContracts = "" Then Return True
        If psSupportedContracts.StartsWith("-") Then
            ' with a leading '-' the list is a list of ones to ignore
            If InStr("," & psSupportedContracts.TrimStart("-").Replace(" ", "") & ",", _
                     "," & psContractID & ",", CompareMethod.Text) > 0 Then Return False
            ' if the ignore list contains a leading wildcard (month/expiry) i.e., X*,
            ' and the contract starts with the letter/digit, don't trade it
            If InStr("," & psSupportedContracts.TrimStart("-").Replace(" ", "") & ",", _
                     "," & Left(psContractID, 1) & "*,", CompareMethod.Text) > 0 Then Return False
            Return True
        Else
            ' there's no leading '-',
            ' forced user-entered lists to upper case so we can do text comparisons and ignore case
            If InStr("," & psSupportedContracts.Replace(" ", "") & ",", _
                     "," & psContractID & ",", CompareMethod.Text) > 0 Then Return True
            ' if the allowed list contains the leading wildcard (month/expiry) i.e., X*,
            ' and the contract starts with the letter/digit, trade it
            If InStr("," & psSupportedContracts.Replace(" ", "") & ",", _
                     "," & Left(psContractID, 1) & "*,", CompareMethod.Text) > 0 Then Return True
            ' Longer patterns such as 'AB*' are only ever compared as literal text.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both filters must pass; AndAlso skips the contract check when the exchange is rejected.
    ''' </summary>
    Public Shared Function IsContractSupported(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psSupportedExchangePrefix As String, ByVal psSupportedExchanges As String, ByVal psSupportedContracts As String) As Boolean
        Return MarketUtil.IsExchangeSupported(psExchangeID, psSupportedExchangePrefix, psSupportedExchanges) _
                AndAlso MarketUtil.IsContractSupported(psContractID, psSupportedContracts)
    End Function

    ''' <summary>
    ''' Uses a fixed table to answer whether penCheckIn is one of the values accepted for
    ''' penCheckFor. Checking for All is true for any penCheckIn, and NoSubscription in penCheckIn
    ''' is accepted by every branch. All in penCheckIn is accepted by no branch except the All one.
    ''' Example: checking for Smart accepts SlowSmart but not FastSmart or TradeOnly.
    ''' </summary>
    Public Shared Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
        Select Case penCheckFor
            Case DepthBuffer.All
                Return True
            Case DepthBuffer.FastTrade
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, _
                        DepthBuffer.Smart, DepthBuffer.FastSmart, DepthBuffer.FastTrade, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.FastSmart
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, _
                        DepthBuffer.Smart, DepthBuffer.FastSmart, DepthBuffer.FastTrade
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.SmartTrade
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, _
                        DepthBuffer.Smart, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.Smart
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.SlowTrade
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SlowSmart, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.SlowSmart
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SlowSmart
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.TradeOnly
                Select Case penCheckIn
                    Case DepthBuffer.TradeOnly, DepthBuffer.NoSubscription
                        Return True
                    Case Else
                        Return False
                End Select
            Case Else
                ' Any other requested value, NoSubscription included, is satisfied only by
                ' NoSubscription.
                Return penCheckIn = DepthBuffer.NoSubscription
        End Select
    End Function

    ''' <summary>
    ''' True for All and the four values whose names contain Trade; Smart, FastSmart, SlowSmart and
    ''' anything else give False.
    ''' </summary>
    Public Shared Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Select Case penDepthBuffer
            Case DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.All, _
                    DepthBuffer.FastTrade, DepthBuffer.TradeOnly
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Merges the required and current values into one that covers both. Group the named values by
    ''' their Fast, Smart or Slow prefix, with TradeOnly in none. The result takes the fastest group
    ''' found in either argument, ranking Fast over Smart over Slow. It is a Trade value whenever
    ''' either argument is FastTrade, SmartTrade, SlowTrade or TradeOnly, and All on either side
    ''' gives All. Example: required SlowTrade with current Smart gives SmartTrade, and required
    ''' Smart with current SlowTrade gives the same.
    ''' </summary>
    Public Shared Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer, ByVal penCurrent As DepthBuffer) As DepthBuffer
        Select Case penRequired
            Case DepthBuffer.All
                Return DepthBuffer.All
            Case DepthBuffer.FastTrade
                If penCurrent = DepthBuffer.All Then Return DepthBuffer.All
                Return DepthBuffer.FastTrade
            Case DepthBuffer.SmartTrade
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.FastSmart
                        Return DepthBuffer.FastTrade
                    Case Else
                        Return DepthBuffer.SmartTrade
                End Select
            Case DepthBuffer.SlowTrade
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.FastSmart
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SmartTrade, DepthBuffer.Smart
                        Return DepthBuffer.SmartTrade
                    Case Else
                        Return DepthBuffer.SlowTrade
                End Select
            Case DepthBuffer.TradeOnly
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.FastSmart
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SmartTrade, DepthBuffer.Smart
                        Return DepthBuffer.SmartTrade
                    Case DepthBuffer.SlowTrade, DepthBuffer.SlowSmart
                        Return DepthBuffer.SlowTrade
                    Case Else
                        Return DepthBuffer.TradeOnly
                End Select
            Case DepthBuffer.FastSmart
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.FastTrade, DepthBuffer.TradeOnly
                        Return DepthBuffer.FastTrade
                    Case Else
                        Return DepthBuffer.FastSmart
                End Select
            Case DepthBuffer.Smart
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.TradeOnly
                        Return DepthBuffer.SmartTrade
                    Case DepthBuffer.FastSmart
                        Return DepthBuffer.FastSmart
                    Case Else
                        Return DepthBuffer.Smart
                End Select
            Case DepthBuffer.SlowSmart
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SmartTrade
                        Return DepthBuffer.SmartTrade
                    Case DepthBuffer.SlowTrade, DepthBuffer.TradeOnly
                        Return DepthBuffer.SlowTrade
                    Case DepthBuffer.FastSmart
                        Return DepthBuffer.FastSmart
                    Case DepthBuffer.Smart
                        Return DepthBuffer.Smart
                    Case Else
                        Return DepthBuffer.SlowSmart
                End Select
            Case Else
                ' A required value not listed above, such as NoSubscription, leaves the current
                ' value unchanged.
                Return penCurrent
        End Select
    End Function


    ''' <summary>
    ''' Compares by underlying integer value, the larger winning and a tie returning penCurrent, so
    ''' the result follows the enum's numbering.
    ''' </summary>
    Public Shared Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels, ByVal penCurrent As DepthLevels) As DepthLevels
        If Convert.ToInt32(penRequired) > Convert.ToInt32(penCurrent) Then
            Return penRequired
        Else
            Return penCurrent
        End If
    End Function

End Class
