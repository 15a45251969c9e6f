' Converts between integer tick counts, displayed prices, decimal values and cash values for a
' given price code and denominator. The tick helpers (add, count, validate and round) take their
' step size from GetTicksNumerator. That step is the fixed piNumerator unless a valid VTT object
' is supplied, in which case the VTT object decides. ConvertTicks and ConvertPrice are
' mirror-image switches on the price code, and ConvertTicksDisplay layers string formatting on top
' of ConvertTicks. Every member is Shared and keeps no state, so calls can come in any order.
Option Strict On

''' <summary>
''' Each of the first six methods repeats the same three-way choice: Nothing, present but invalid,
''' or valid VTT.
''' </summary>
Public Class PriceConversion
    Public Shared Function TicksAdd( _
            ByVal piNumeratorsToAdd As Integer, _
            ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer

        ' Without a VTT, the step is linear. With piTicks 100, piNumeratorsToAdd 3 and piNumerator
        ' 2, the result is 106.
        If poVTT Is Nothing Then
            Return piTicks + piNumeratorsToAdd * piNumerator
        Else
            ' An invalid VTT gets the same linear treatment as a missing one, so only a valid VTT
            ' changes the arithmetic.
            If poVTT.IsValid = False Then
                Return piTicks + piNumeratorsToAdd * piNumerator
            Else
                Return poVTT.AddNums(piTicks, piNumeratorsToAdd)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reports whether piTicks falls exactly on the step chosen by GetTicksNumerator. With ticks 10
    ''' and step 4, 10 Mod 4 is 2, so the result is False. A step of 0 makes Integer Mod throw
    ''' DivideByZeroException.
    ''' </summary>
    Public Shared Function ValidateTicks(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Boolean
        Dim piNum As Integer = GetTicksNumerator(piTicks, psPriceCode, piDenominator, piNumerator, poVTT)
        Return (piTicks Mod piNum = 0)
    End Function

    ''' <summary>
    ''' Counts how many steps separate two tick values, signed from first to second.
    ''' </summary>
    Public Shared Function CountNumerators( _
            ByVal piFirstTicks As Integer, ByVal piSecondTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        If poVTT Is Nothing Then
            ' The / operator is floating division, and Fix truncates toward zero. From 100 to 107
            ' with step 2 gives 3.5, which becomes 3. From 107 to 100 gives -3.5, which becomes
            ' -3, so partial steps are dropped in both directions.
            Return CInt(Fix((piSecondTicks - piFirstTicks) / piNumerator))
        Else
            If poVTT.IsValid = False Then
                Return CInt(Fix((piSecondTicks - piFirstTicks) / piNumerator))
            Else
                ' With a valid VTT, each tick value is mapped separately and the two results are
                ' subtracted, rather than dividing the difference.
                Return poVTT.TicksToNums(piSecondTicks) - poVTT.TicksToNums(piFirstTicks)
            End If
        End If
    End Function
    ''' <summary>
    ''' The single source of the step size used by ValidateTicks and the three rounding methods.
    ''' piTicks is passed on only to the VTT, so the step can vary with the tick value.
    ''' </summary>
    Public Shared Function GetTicksNumerator(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        If poVTT Is Nothing Then
            Return piNumerator
        Else
            If poVTT.IsValid = False Then
                Return piNumerator
            Else
                Return poVTT.GetNumeratorForTicks(piTicks)
            End If
        End If
    End Function

    ''' <summary>
    ''' Rounds piTicks to the nearest multiple of the step.
    ''' </summary>
    Public Shared Function RoundTicks(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        Dim piNum As Integer
        Try
            ' piNum is still 0 in the trace line if this call throws, because it is never
            ' assigned.
            piNum = GetTicksNumerator(piTicks, psPriceCode, piDenominator, piNumerator, poVTT)
            ' Convert.ToInt32 on a Double rounds halves to even. With step 4, ticks 10 gives 2.5,
            ' then 2, then 8. Ticks 14 gives 3.5, then 4, then 16. A step of 0 yields infinity or
            ' NaN, and the conversion throws OverflowException.
            Return Convert.ToInt32(piTicks / piNum) * piNum
        Catch ex As Exception
            ' Any failure is written to Trace under the category "EMail" with all inputs and the
            ' step, then rethrown so the caller still sees it.
            Trace.WriteLine(String.Format("PriceConversion::RoundTicks piTicks: {0}, psPriceCode: {1}, piDenominator: {2}, piNumerator: {3}, VTT: {4}, iNum: {5}, Error: {6}", piTicks, psPriceCode, piDenominator, piNumerator, (Not poVTT Is Nothing), piNum, ex.ToString), "EMail")
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as RoundTicks, but always moves toward negative infinity.
    ''' </summary>
    Public Shared Function RoundTicksDown(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        Dim piNum As Integer
        Try
            piNum = GetTicksNumerator(piTicks, psPriceCode, piDenominator, piNumerator, poVTT)
            ' Math.Floor makes negative ticks move further from zero. Ticks -10 with step 4 gives
            ' -2.5, then -3, then -12, while ticks 10 gives 8.
            Return Convert.ToInt32(Math.Floor(Convert.ToDouble(piTicks) / Convert.ToDouble(piNum))) * piNum
        Catch ex As Exception
            Trace.WriteLine(String.Format("PriceConversion::RoundTicksDown piTicks: {0}, psPriceCode: {1}, piDenominator: {2}, piNumerator: {3}, VTT: {4}, iNum: {5}, Error: {6}", piTicks, psPriceCode, piDenominator, piNumerator, (Not poVTT Is Nothing), piNum, ex.ToString), "EMail")
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as RoundTicks, but always moves toward positive infinity.
    ''' </summary>
    Public Shared Function RoundTicksUp(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        Dim piNum As Integer
        Try
            piNum = GetTicksNumerator(piTicks, psPriceCode, piDenominator, piNumerator, poVTT)
            ' Ticks 10 with step 4 gives 2.5, then 3, then 12. Ticks -10 gives -2.5, then -2, then
            ' -8.
            Return Convert.ToInt32(Math.Ceiling(Convert.ToDouble(piTicks) / Convert.ToDouble(piNum))) * piNum
        Catch ex As Exception
            Trace.WriteLine(String.Format("PriceConversion::RoundTicksUp piTicks: {0}, psPriceCode: {1}, piDenominator: {2}, piNumerator: {3}, VTT: {4}, iNum: {5}, Error: {6}", piTicks, psPriceCode, piDenominator, piNumerator, (Not poVTT Is Nothing), piNum, ex.ToString), "EMail")
            Throw (ex)
        End Try
    End Function



    ''' <summary>
    ''' Turns a tick count into the number shown for a price code. ConvertPrice holds the inverse
    ''' formula for each code, so a change here usually needs a matching change there.
    ''' </summary>
    Public Shared Function ConvertTicks(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer) As Double
        Dim dblDisplay As Double
        Dim dblXX As Double
        Dim iYY As Integer
        ' The outer match is exact and case-sensitive. A VB String that is Nothing compares equal
        ' to "", so it also takes the first branch.
        Select Case psPriceCode
            Case "", "0"
                ' The plain case is ticks over denominator. Ticks 250 with denominator 100 gives
                ' 2.5.
                dblDisplay = piTicks / piDenominator
            Case Else
                ' UCase makes the remaining codes case-insensitive, so "a" behaves like "A".
                Select Case UCase(psPriceCode)
                    Case "A", "MA"         'text
                        ' Ticks 25 with denominator 8 gives 3.125 times 10, which is 31.25.
                        dblDisplay = piTicks / piDenominator * 10
                    Case "B"        'text
                        ' The whole part and the fraction are split, then recombined in a
                        ' different base. Ticks 25 with denominator 8 gives 3.125: iYY is 3, dblXX
                        ' is 0.125, and the display is 30 + 1 = 31. Fix truncates toward zero, so
                        ' -25 gives -31.
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        dblDisplay = iYY * 10 + dblXX * 8
                    Case "C", "MB"        'whole numbers
                        ' Same scaling as "A", but truncated. 31.25 becomes 31.
                        dblDisplay = Fix(piTicks / piDenominator * 10)
                    Case "D", "MC"         'text
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        dblDisplay = iYY * 10 + dblXX * 8
                    Case "E"        'whole numbers
                        dblDisplay = Fix(piTicks / piDenominator * 10)
                    Case "MD"         'text
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        ' Whole part times 100 plus fraction times 16.
                        dblDisplay = iYY * 100 + dblXX * 16
                    Case "F", "ME"         'text
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        ' Ticks 100 with denominator 32 gives 3.125, so the display is 300 + 4 =
                        ' 304.
                        dblDisplay = iYY * 100 + dblXX * 32
                    Case "G", "MF", "26"         'text
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        dblDisplay = iYY * 100 + dblXX * 64
                    Case "H", "MG"         'text
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        dblDisplay = iYY * 1000 + dblXX * 320
                    Case "I", "MH"        'whole numbers
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        ' Same formula as "H", but the result is truncated to a whole number.
                        dblDisplay = Fix(iYY * 1000 + dblXX * 320)
                    Case "J", "MI"         'text
                        iYY = Convert.ToInt32(Fix(piTicks / piDenominator))
                        dblXX = piTicks / piDenominator - iYY
                        dblDisplay = iYY * 1000 + dblXX * 640
                    Case "K"
                        dblDisplay = piTicks / piDenominator * 10
                    Case "L"
                        dblDisplay = piTicks / piDenominator * 10
                    Case "M"
                        dblDisplay = piTicks / piDenominator * 10
                    Case "N"
                        ' Codes N through Q pass the tick count through unchanged and ignore the
                        ' denominator.
                        dblDisplay = piTicks
                    Case "O"     'decimal
                        dblDisplay = piTicks
                    Case "P"     'decimal-tenth
                        dblDisplay = piTicks
                    Case "Q"     'decimal-hundreth
                        dblDisplay = piTicks
                    Case "R"     'decimal-10s/decimal-tenth
                        ' Ticks 257 with denominator 100 gives 25.7, which truncates to 25.
                        dblDisplay = Fix(piTicks / piDenominator * 10)
                    Case "S"     'decimal-100s/decimal-hundreth
                        dblDisplay = Fix(piTicks / piDenominator * 100)
                    Case "25"
                        ' Works on raw ticks and ignores the denominator. Ticks 70 gives
                        ' Fix(2.1875) = 2, so 200 + 70 Mod 32 = 206.
                        dblDisplay = Fix(piTicks / 32) * 100 + piTicks Mod 32
                    Case "27"
                        ' Ticks 70 gives 1 × 1000 + (6 × 10) / 2 = 1030.
                        dblDisplay = Fix(piTicks / 64) * 1000 + ((piTicks Mod 64) * 10) / 2
                    Case "I0"
                        ' Zero ticks is caught first, so the reciprocal below never divides by
                        ' zero.
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            ' Displays the reciprocal of the ticks, rounded to 1/piDenominator.
                            ' Int floors after adding 0.5. Ticks 3 with denominator 100 gives
                            ' 33.33 + 0.5, which floors to 33, so 0.33 is shown.
                            dblDisplay = Int((1 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I1"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((10 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I2"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            ' Ticks 4 with denominator 100 gives 25 × 100 = 2500, so 25 is shown.
                            dblDisplay = Int((100 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I3"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((1000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I4"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((10000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I5"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((100000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I6"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((1000000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I7"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((10000000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I8"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((100000000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case "I9"
                        If piTicks = 0 Then
                            dblDisplay = 0
                        Else
                            dblDisplay = Int((1000000000 / piTicks * piDenominator) + 0.5) / piDenominator
                        End If
                    Case Else
                        ' Any unlisted code falls back to the plain ticks over denominator.
                        dblDisplay = piTicks / piDenominator
                End Select
        End Select
        Return dblDisplay
    End Function

    ''' <summary>
    ''' Formats ConvertTicks output as text. A non-empty psPriceFormat is used as given.
    ''' </summary>
    Public Shared Function ConvertTicksDisplay(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, Optional ByVal psPriceFormat As String = "") As String
        Dim dblDisplay As Double = ConvertTicks(piTicks, psPriceCode, piDenominator)
        Dim sFormat As String = psPriceFormat
        If String.IsNullOrEmpty(sFormat) Then
            ' This match has no UCase, so lower-case "i2" takes the Case Else format even though
            ' ConvertTicks treats it as "I2".
            Select Case psPriceCode
                Case Is = "", Is = "0", Is = "I0", Is = "I1", Is = "I2", Is = "I3", Is = "I4", Is = "I5", Is = "I6", Is = "I7", Is = "I8", Is = "I9"
                    ' The number of decimal places is one less than the digit count of the
                    ' denominator. Denominator 100 gives "0.00", and denominator 8 or 1 gives "0".
                    sFormat = New String("0"c, CStr(piDenominator).Length - 1)
                    If sFormat = "" Then
                        sFormat = "0"
                    Else
                        sFormat = "0." & sFormat
                    End If
                Case Else
                    ' tick code
                    sFormat = "0"
            End Select
        End If
        Return Format(dblDisplay, sFormat)
    End Function

    ''' <summary>
    ''' Turns a displayed price back into an integer tick count, inverting ConvertTicks code by
    ''' code. Results outside the Integer range make Convert.ToInt32 throw OverflowException.
    ''' </summary>
    Public Shared Function ConvertPrice(ByVal pdblPrice As Double, ByVal psPriceCode As String, ByVal piDenominator As Integer) As Integer
        Dim dblXX As Double
        Dim iYY As Integer
        Select Case psPriceCode
            Case "", "0"
                If pdblPrice > 0 Then
                    ' A tiny margin of 1/(10000 × denominator) is added before truncating, to
                    ' absorb floating error. Price 0.29 with denominator 100 multiplies to
                    ' 28.999999999999996, and the margin lifts it above 29 so it truncates to 29.
                    ' Convert.ToInt64 keeps 10000 × piDenominator from overflowing Integer once
                    ' the denominator passes about 214748.
                    Return Convert.ToInt32(Fix(pdblPrice * piDenominator + 1 / (10000 * Convert.ToInt64(piDenominator))))
                Else
                    ' The margin is subtracted for zero and negative prices so truncation toward
                    ' zero still lands on the right tick. A price of 0 returns 0.
                    Return Convert.ToInt32(Fix(pdblPrice * piDenominator - 1 / (10000 * Convert.ToInt64(piDenominator))))
                End If
            Case Else
                Select Case UCase(psPriceCode)
                    Case "A", "MA"          'text
                        ' Outside the plain case, Convert.ToInt32 rounds halves to even rather
                        ' than truncating. Price 31.25 with denominator 8 gives 25.
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "B"         'text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 10))
                        dblXX = (pdblPrice - iYY * 10) / 8
                        ' Price 31 gives iYY 3 and dblXX (31 − 30) / 8 = 0.125, so 3.125 × 8 = 25
                        ' ticks. That reverses the "B" example in ConvertTicks.
                        Return Convert.ToInt32((dblXX + iYY) * piDenominator)
                    Case "C"         'whole numbers
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "MB"
                        ' The test is on multiples of 5: 30 is left alone, while 31 becomes 31.5
                        ' before scaling. With denominator 8, 31.5 gives 25.2, which rounds to 25.
                        If Not pdblPrice Mod 5 = 0 Then
                            ' if it is not an integer
                            If pdblPrice > 0 Then
                                pdblPrice = pdblPrice + 0.5
                            ElseIf pdblPrice < 0 Then
                                pdblPrice = pdblPrice - 0.5
                            End If
                        End If
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "D", "MC"          'text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 10))
                        dblXX = (pdblPrice - iYY * 10) / 8
                        Return Convert.ToInt32((dblXX + iYY) * piDenominator)
                    Case "E"        'whole numbers
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "MD"        'whole numbers
                        iYY = Convert.ToInt32(Fix(pdblPrice / 100))
                        dblXX = (pdblPrice - iYY * 100) / 16
                        Return Convert.ToInt32((iYY + dblXX) * piDenominator)
                    Case "F", "ME"        ' text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 100))
                        dblXX = (pdblPrice - iYY * 100) / 32
                        ' Price 304 gives iYY 3 and dblXX 4 / 32 = 0.125, so 3.125 × 32 = 100
                        ' ticks, the reverse of the "F" display example.
                        Return Convert.ToInt32((iYY + dblXX) * piDenominator)
                    Case "G", "MF", "26"         'text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 100))
                        dblXX = (pdblPrice - iYY * 100) / 64
                        Return Convert.ToInt32((dblXX + iYY) * piDenominator)
                    Case "H", "MG"         'text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 1000))
                        dblXX = (pdblPrice - iYY * 1000) / 320
                        Return Convert.ToInt32((iYY + dblXX) * piDenominator)
                    Case "I"         'text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 1000))
                        dblXX = (pdblPrice - iYY * 1000) / 320
                        ' "I" is computed the same way as "H" here, with no rounding adjustment.
                        Return Convert.ToInt32((dblXX + iYY) * piDenominator)

                    Case "MH"            'whole numbers
                        ' Same multiple-of-5 nudge as "MB", applied before the 1000/320 split.
                        If Not pdblPrice Mod 5 = 0 Then
                            ' if it is not an integer
                            If pdblPrice > 0 Then
                                pdblPrice = pdblPrice + 0.5
                            ElseIf pdblPrice < 0 Then
                                pdblPrice = pdblPrice - 0.5
                            End If
                        End If
                        iYY = Convert.ToInt32(Fix(pdblPrice / 1000))
                        dblXX = (pdblPrice - iYY * 1000) / 320
                        Return Convert.ToInt32((dblXX + iYY) * piDenominator)
                    Case "J", "MI"          'text
                        iYY = Convert.ToInt32(Fix(pdblPrice / 1000))
                        dblXX = (pdblPrice - iYY * 1000) / 640
                        Return Convert.ToInt32((dblXX + iYY) * piDenominator)
                    Case "K"
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "L"
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "M"
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "N"
                        ' Codes N through Q return the price rounded to an integer and ignore the
                        ' denominator.
                        Return Convert.ToInt32(pdblPrice)
                    Case "O"     'decimal
                        Return Convert.ToInt32(pdblPrice)
                    Case "P"     'decimal-tenth
                        Return Convert.ToInt32(pdblPrice)
                    Case "Q"     'decimal-hundreth
                        Return Convert.ToInt32(pdblPrice)
                    Case "R"     'decimal-10s/decimal-tenth
                        Return Convert.ToInt32(pdblPrice / 10 * piDenominator)
                    Case "S"     'decimal-100s/decimal-hundreth
                        Return Convert.ToInt32(pdblPrice / 100 * piDenominator)
                    Case "25"
                        ' Price 206 gives Fix(2.06) × 32 + 206 Mod 100, which is 64 + 6 = 70
                        ' ticks. Mod on a Double keeps any fraction, which is then rounded.
                        Return Convert.ToInt32(Fix(pdblPrice / 100) * 32 + (pdblPrice Mod 100))
                    Case "27"
                        ' Price 1030 gives 1 × 64 + 30 × 2 / 10 = 70 ticks.
                        Return Convert.ToInt32(Fix(pdblPrice / 1000) * 64 + ((pdblPrice Mod 1000) * 2 / 10))
                    Case "I0"
                        ' A zero price returns 0 ticks instead of dividing.
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            ' The reciprocal codes ignore the denominator. A small price can make
                            ' the quotient exceed the Integer range.
                            Return Convert.ToInt32((1 / pdblPrice))
                        End If
                    Case "I1"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(10 / pdblPrice)
                        End If
                    Case "I2"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            ' A display of 25 gives 100 / 25 = 4 ticks, matching the "I2" example
                            ' in ConvertTicks.
                            Return Convert.ToInt32(100 / pdblPrice)
                        End If
                    Case "I3"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(1000 / pdblPrice)
                        End If
                    Case "I4"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(10000 / pdblPrice)
                        End If
                    Case "I5"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(100000 / pdblPrice)
                        End If
                    Case "I6"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(1000000 / pdblPrice)
                        End If
                    Case "I7"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(10000000 / pdblPrice)
                        End If
                    Case "I8"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(100000000 / pdblPrice)
                        End If
                    Case "I9"
                        If pdblPrice = 0 Then
                            Return 0
                        Else
                            Return Convert.ToInt32(1000000000 / pdblPrice)
                        End If
                    Case Else
                        ' Unlisted codes multiply by the denominator and round halves to even.
                        Return Convert.ToInt32(pdblPrice * piDenominator)
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Most parameters pass straight through to Yield.YieldBond. CShort throws OverflowException if
    ''' piBasis falls outside the Short range.
    ''' </summary>
    Public Shared Function CalcYield(ByVal pdblParValue As Double, ByVal piYears As Integer, ByVal pdblRate As Double, ByVal pdblPriceValue As Double, ByVal pdblRedemption As Double, ByVal pdblPaymentsPerYear As Double, ByVal piBasis As Integer) As Double
        ' Par is always 100, and the dates always run from 1 Jan 2000 to 1 Jan of 2000 + piYears,
        ' so only the term in years counts. The result is scaled by 100.
        Return Yield.YieldBond(100, New Date(2000, 1, 1), New Date(2000 + piYears, 1, 1), pdblRate, pdblPriceValue, pdblRedemption, pdblPaymentsPerYear, CShort(piBasis)) * 100
    End Function
    ''' <summary>
    ''' A nonzero piDecimalModifier replaces the denominator as the divisor. Ticks 250 gives 2.5
    ''' with modifier 0 and denominator 100, or 0.25 with modifier 1000.
    ''' </summary>
    Public Shared Function ConvertTicksToDecimal(ByVal pdblTicks As Double, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal piDecimalModifier As Integer) As Double
        If piDecimalModifier = 0 Then
            Return pdblTicks / piDenominator
        Else
            Return pdblTicks / piDecimalModifier
        End If
    End Function

    ''' <summary>
    ''' The inverse of ConvertTicksToDecimal, using the same choice of scale. 2.5 with modifier 0
    ''' and denominator 100 gives 250.
    ''' </summary>
    Public Shared Function ConvertDecimalToTicks(ByVal pdblDecimal As Double, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal piDecimalModifier As Integer) As Double
        If piDecimalModifier = 0 Then
            Return pdblDecimal * piDenominator
        Else
            Return pdblDecimal * piDecimalModifier
        End If
    End Function
    ''' <summary>
    ''' Converts ticks to money as whole steps times the value of one step. Ticks 6, numerator 2 and
    ''' tick value 12.5 give 37.5.
    ''' </summary>
    Public Shared Function ConvertTicksToCashValue(ByVal pdblTicks As Double, ByVal piNumerator As Integer, ByVal pdblTickValue As Double) As Double
        Try
            ' The arithmetic is Double, so a zero numerator gives infinity or NaN rather than an
            ' exception.
            Return pdblTicks / piNumerator * pdblTickValue
        Catch ex As Exception
            ' The trace text names the method ConvertTicksToValue, which is the label to search
            ' for in logs.
            Trace.WriteLine(String.Format("PriceConversion::ConvertTicksToValue pdblTicks: {0}, piNumerator: {1}, pdblTickValue: {2}, Error: {3}", pdblTicks, piNumerator, pdblTickValue, ex.ToString), "EMail")
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' The inverse of ConvertTicksToCashValue, truncated to whole ticks but returned as a Double.
    ''' </summary>
    Public Shared Function ConvertCashValueToTicks(ByVal pdblValue As Double, ByVal piNumerator As Integer, ByVal pdblTickValue As Double) As Double
        Try
            ' A value of 40 with tick value 12.5 and numerator 2 gives 6.4, truncated to 6. A zero
            ' tick value gives infinity, which Convert.ToInt32 rejects with OverflowException;
            ' that is then traced under the name ConvertValueToTicks and rethrown.
            Return Convert.ToInt32(Fix(pdblValue / pdblTickValue * piNumerator))
        Catch ex As Exception
            Trace.WriteLine(String.Format("PriceConversion::ConvertValueToTicks pdblValue: {0}, piNumerator: {1}, pdblTickValue: {2}, Error: {3}", pdblValue, piNumerator, pdblTickValue, ex.ToString), "EMail")
            Throw (ex)
        End Try
    End Function
End Class
