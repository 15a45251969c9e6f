Option Strict Off
Option Explicit On

Module Yield
	''' <summary>
	''' With more than one coupon left, two yield guesses are refined by linear interpolation, each
	''' repriced through BondPrice, until the price is within 0.000001 of BPrice or 21 rounds pass.
	''' With one coupon left, a closed simple-interest formula is used. Both paths return the
	''' per-period yield times PaymentsPerYear.
	''' </summary>
	Public Function YieldBond(ByVal ParValue As Double, ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal AnnualRate As Double, ByVal BPrice As Double, ByVal Redemption As Double, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Double 'for bond pricing
		'Valid Basis inputs:
		'0=30/360
		'1=Actual/Actual
		'2=Actual/360
		'3=Actual/365
		'4=European 30/360

		'PaymentsPerYear must be 1, 2, 3, 4, 6, or 12.

		Dim DaysToTerminationBS As Double
		' Despite its name, this holds the whole coupon period length from CoupDays. Days since
		' the previous coupon are in DaysToTerminationBS.
		Dim DaysFromPreviousCouponToSettle As Double
		Dim DaysFromSettleToNextCoupon As Double 'days between settlement date and next coupon payment after Settlement
		Dim DaysInPeriodFromSettleToNextCoupon As Double

		Dim CouponRate As Double
		Dim PeriodRate As Double
		Dim NumTerminators As Double 'number of coupon payments between settlement date and termination date
		Dim SumPeriods1to4 As Double
		Dim SPeriod5toN As Double
		'Temp variables for iteration.
		Dim lFirst As Double, lSecond As Double, lYield As Double
		Dim dblThird As Double, dblFourth As Double, dblYieldGuess As Double

		Dim intCntr As Integer

		'Calculate the days between previous coupon and security settle dt.
		DaysToTerminationBS = CoupDaysBS(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		'Calculate number of days in the terminator, or payment period.
		DaysFromPreviousCouponToSettle = CoupDays(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		DaysFromSettleToNextCoupon = CoupDaysNC(SettleDate, MaturityDate, PaymentsPerYear, Basis)

		CouponRate = (ParValue * AnnualRate) / PaymentsPerYear
		PeriodRate = RatePerPeriod(AnnualRate, PaymentsPerYear)
		NumTerminators = CoupNum(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		' This is the fractional number of periods to maturity: 3 coupons left with 45 of 180
		' period days to the next gives 2 + 0.25 = 2.25.
		DaysInPeriodFromSettleToNextCoupon = (NumTerminators - 1) + (DaysFromSettleToNextCoupon / DaysFromPreviousCouponToSettle)

		Select Case NumTerminators
			' The first guess (next line) is a per-period yield: (coupon + (par - price) /
			' periods) / ((par + 2 * price) / 3). With par 100, coupon 3, price 95 and 10 periods,
			' this is 3.5 / 96.67, about 0.0362.
			Case Is > 1
				'Initial guess for true yield.
				lSecond = ((CouponRate + (ParValue - BPrice) / DaysInPeriodFromSettleToNextCoupon) / ((ParValue + 2 * BPrice) / 3))

				'Calculated BondPrice for the initial guess.
				lFirst = BondPrice(ParValue, SettleDate, MaturityDate, AnnualRate, lSecond * PaymentsPerYear, Redemption, PaymentsPerYear, Basis)

				'Check to make sure that the yield guess isn't dead on.
				If lFirst = BPrice Then
					' BondPrice divides its yield by PaymentsPerYear, so passing lSecond *
					' PaymentsPerYear prices at the per-period yield lSecond.
					YieldBond = lSecond * PaymentsPerYear
					Exit Function
				End If

				'Test to see whether the second guess was too high or too low.
				If lFirst > BPrice Then
					' Price falls as yield rises, so a computed price above BPrice calls for a
					' higher second guess, 0.0001 per period away.
					dblThird = lSecond + 0.0001
				Else
					dblThird = lSecond - 0.0001
				End If

				'Calculated BondPrice for the second guess.
				dblFourth = BondPrice(ParValue, SettleDate, MaturityDate, AnnualRate, dblThird * PaymentsPerYear, Redemption, PaymentsPerYear, Basis)

				'Iterate to find yield
				'Only 21 iterations allowed.
				For intCntr = 0 To 20
					'Using the linear interpolation method to more closely approximate the yield.
					dblYieldGuess = ((lFirst - BPrice) / (lFirst - dblFourth)) * (dblThird - lSecond) + lSecond
					' The guess above is where the straight line through (lSecond, lFirst) and
					' (dblThird, dblFourth) reaches BPrice.
					lYield = BondPrice(ParValue, SettleDate, MaturityDate, AnnualRate, dblYieldGuess * PaymentsPerYear, Redemption, PaymentsPerYear, Basis)

					If lYield > BPrice And lYield - BPrice < 0.000001 Then
						'This calculated yield is within the required tolerance.
						YieldBond = dblYieldGuess * PaymentsPerYear
						Exit Function
					ElseIf lYield < BPrice And BPrice - lYield < 0.000001 Then
						'This calculated yield is within the required tolerance.
						YieldBond = dblYieldGuess * PaymentsPerYear
						Exit Function
					End If

					'dblYieldGuess is not dead on the true yield.
					If Math.Abs(lFirst - BPrice) > Math.Abs(dblFourth - BPrice) Then
						' The endpoint whose price is further from BPrice is replaced by the
						' newest point, so the next interpolation uses the two closest prices,
						' which need not bracket the target.
						lFirst = lYield
						lSecond = dblYieldGuess
					Else
						dblFourth = lYield
						dblThird = dblYieldGuess
					End If
				Next intCntr
				'The tolerance level cannot be reached.
				YieldBond = (dblYieldGuess * PaymentsPerYear)
				' After 21 rounds without meeting the tolerance, the last guess is returned
				' anyway, unless Err holds a nonzero number, which gives -9999.
				If Err.Number Then
					YieldBond = -9999
				End If
			Case Else
				'NumTerminators = 1
				'Simple interest calculation for a one term coupon
				SPeriod5toN = (Redemption / ParValue) + (AnnualRate / PaymentsPerYear)
				' The amount received at maturity per unit of par is set against the price plus
				' accrued interest. With redemption and par 100, rate 0.06, 2 payments, price 99
				' and 90 days elapsed, remaining and per period: (1.03 - 1.005) / 1.005 * 2 * 180
				' / 90 is about 0.0995.
				SumPeriods1to4 = (BPrice / ParValue) + (DaysToTerminationBS / DaysFromPreviousCouponToSettle) * AnnualRate / PaymentsPerYear
				YieldBond = ((SPeriod5toN - SumPeriods1to4) / SumPeriods1to4) * PaymentsPerYear * DaysFromPreviousCouponToSettle / DaysFromSettleToNextCoupon
		End Select
	End Function

	Public Function CoupDaysBS(ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Integer
		Dim PreviousCoupon As Date
		PreviousCoupon = CoupPcd(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		CoupDaysBS = DaysBetween(PreviousCoupon, SettleDate, Basis)
	End Function

	''' <summary>
	''' Steps back one period at a time from maturity until a coupon date is on or before
	''' settlement. If settlement is on or after the first step, that step is returned.
	''' </summary>
	Public Function CoupPcd(ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Date
		Dim CouponDate As Date
		CouponDate = MaturityDate
		Do
			CouponDate = CoupPrev(CouponDate, MaturityDate, PaymentsPerYear, Basis)
		Loop While CouponDate > SettleDate
		CoupPcd = CouponDate
	End Function

	''' <summary>
	''' Months back are counted from maturity, not from CurrentCoupon, so AddMonths clipping does
	''' not build up: after a step lands on a 28th, the next is taken again from maturity's day.
	''' When maturity is a month end, a result such as a 30th in a 31-day month is rolled forward to
	''' the 31st.
	''' </summary>
	Public Function CoupPrev(ByVal CurrentCoupon As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByRef Basis As Short) As Date
		Dim MonthsPerPeriod As Integer = Convert.ToInt32(12 / PaymentsPerYear)
		Dim PreviousCoupon As Date
		Dim MonthsBack As Integer = (MaturityDate.Year - CurrentCoupon.Year) * 12 + MaturityDate.Month - CurrentCoupon.Month + MonthsPerPeriod
		PreviousCoupon = MaturityDate.AddMonths(-1 * MonthsBack)
		If EndOfMonth(MaturityDate) And Not EndOfMonth(PreviousCoupon) Then
			Do
				PreviousCoupon = PreviousCoupon.AddDays(1)
			Loop While Not EndOfMonth(PreviousCoupon)
		End If
		CoupPrev = PreviousCoupon
	End Function

	Public Function EndOfMonth(ByVal Date1 As Date) As Boolean
		Dim Month1 As Integer, Month2 As Integer
		Dim NextDay As Date = Date1.AddDays(1)
		Month1 = Date1.Month
		Month2 = NextDay.Month
		If Month1 = Month2 Then
			EndOfMonth = False
		Else
			EndOfMonth = True
		End If
	End Function

	''' <summary>
	''' For the 30/360 bases the day numbers are adjusted, then months count 30 days and years 360.
	''' From the 31st to the 31st two months later, both days become 30, giving 60. Basis 0 also
	''' treats the last day of February as day 30. Bases 1 to 3 count calendar days, and any other
	''' basis returns 0.
	''' </summary>
	Public Function DaysBetween(ByVal Date1 As Date, ByVal Date2 As Date, ByRef Basis As Short) As Integer
		Dim Day1 As Integer, Day2 As Integer
		If Basis = 0 Or Basis = 4 Then
			Dim Month1 As Integer = Date1.Month
			Day1 = Date1.Day
			Dim Month2 As Integer
			Dim Year1 As Integer = Date1.Year
			Month2 = Date2.Month
			Day2 = Date2.Day
			Dim Year2 As Integer = Date2.Year
			Dim NextDay As Date = Date2.AddDays(1)
			If Basis = 0 And NextDay.Month = 3 And Date2.AddDays(1).Day = 1 And Date1.AddDays(1).Month = 3 And Date1.AddDays(1).Day = 1 Then
				Day2 = 30
			End If
			If Basis = 0 And Date1.AddDays(1).Month = 3 And Date1.AddDays(1).Day = 1 Then
				Day1 = 30
			End If
			If Day2 = 31 And (Day1 >= 30 Or Basis = 4) Then
				Day2 = 30
			End If
			If Day1 = 31 Then
				Day1 = 30
			End If
			DaysBetween = (Year2 - Year1) * 360 + (Month2 - Month1) * 30 + (Day2 - Day1)
		ElseIf Basis = 1 Or Basis = 2 Or Basis = 3 Then
			DaysBetween = Date2.Subtract(Date1).Days
		End If
	End Function

	''' <summary>
	''' Only Actual/Actual measures the real days between the surrounding coupons; the other bases
	''' divide 360 or 365 by PaymentsPerYear, so semiannual basis 3 gives 182.5.
	''' </summary>
	Public Function CoupDays(ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Double
		Select Case Basis
			Case 0
				CoupDays = 360 / PaymentsPerYear
			Case 1
				Dim NextCoupon As Date
				Dim PreviousCoupon As Date = CoupPcd(SettleDate, MaturityDate, PaymentsPerYear, Basis)
				NextCoupon = CoupNcd(SettleDate, MaturityDate, PaymentsPerYear, Basis)
				CoupDays = NextCoupon.Subtract(PreviousCoupon).Days
			Case 2
				CoupDays = 360 / PaymentsPerYear
			Case 3
				CoupDays = 365 / PaymentsPerYear
			Case 4
				CoupDays = 360 / PaymentsPerYear
		End Select
	End Function

	Public Function CoupNcd(ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Date
		Dim PreviousCoupon As Date = CoupPcd(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		CoupNcd = CoupNext(PreviousCoupon, MaturityDate, PaymentsPerYear, Basis)
	End Function

	Public Function CoupNext(ByVal CurrentCoupon As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Date
		Dim NextCoupon As Date
		Dim MonthsPerPeriod As Integer = Convert.ToInt32(12 / PaymentsPerYear)
		Dim MonthsBack As Integer = (MaturityDate.Year - CurrentCoupon.Year) * 12 + MaturityDate.Month - CurrentCoupon.Month - MonthsPerPeriod
		NextCoupon = MaturityDate.AddMonths(-1 * MonthsBack)
		If EndOfMonth(MaturityDate) And Not EndOfMonth(NextCoupon) Then
			Do
				NextCoupon = NextCoupon.AddDays(1)
			Loop While Not EndOfMonth(NextCoupon)
		End If
		CoupNext = NextCoupon
	End Function

	''' <summary>
	''' For bases 0 and 4 this is the period length minus the elapsed days, so the two always add to
	''' CoupDays. An invalid basis shows a message box and returns 0.
	''' </summary>
	Public Function CoupDaysNC(ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Double
		Dim DaysBS As Double
		If Basis = 0 Or Basis = 4 Then
			DaysBS = CoupDaysBS(SettleDate, MaturityDate, PaymentsPerYear, Basis)
			Dim DaysInPeriod As Double = CoupDays(SettleDate, MaturityDate, PaymentsPerYear, Basis)
			CoupDaysNC = DaysInPeriod - DaysBS
		ElseIf Basis = 1 Or Basis = 2 Or Basis = 3 Then
			Dim NextCoupon As Date = CoupNcd(SettleDate, MaturityDate, PaymentsPerYear, Basis)
			CoupDaysNC = DaysBetween(SettleDate, NextCoupon, Basis)
		Else
			MsgBox("Invalid Basis - must be 0-4", MsgBoxStyle.OkOnly)
		End If
	End Function

	''' <summary>
	''' The count includes the coupon at maturity and every coupon after settlement, and is always
	''' at least 1.
	''' </summary>
	Public Function CoupNum(ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Integer
		Dim CouponDate As Date = MaturityDate
		Dim Count As Integer = 0
		Do
			CouponDate = CoupPrev(CouponDate, MaturityDate, PaymentsPerYear, Basis)
			Count = Count + 1
		Loop While CouponDate > SettleDate
		CoupNum = Count
	End Function

	Public Function RatePerPeriod(ByRef SRate As Double, ByRef PeriodsPerYear As Double) As Double
		RatePerPeriod = SRate / PeriodsPerYear
		If Err.Number Then RatePerPeriod = -9999
	End Function

	''' <summary>
	''' Redemption and each remaining coupon are discounted at YieldToMaturity / PaymentsPerYear per
	''' period over fractional period counts, then accrued interest is subtracted.
	''' DaysFromLastCouponBS holds the period length from CoupDays.
	''' </summary>
	Function BondPrice(ByVal ParValue As Double, ByVal SettleDate As Date, ByVal MaturityDate As Date, ByVal AnnualRate As Double, ByVal YieldToMaturity As Double, ByVal Redemption As Double, ByVal PaymentsPerYear As Double, ByVal Basis As Short) As Double
		Dim DaysToTerminatorBS As Double
		Dim DaysFromLastCouponBS As Double
		Dim DaysFromSettleToNextCoupon As Double

		Dim CouponPayment As Double
		Dim PeriodRate As Double
		Dim CoupCounter As Integer
		Dim NumTerminators As Integer
		Dim Periods As Double
		Dim AccruedInterestToSettle As Double
		Dim PriceRedemption As Double
		Dim PriceCoupons As Double

		DaysToTerminatorBS = CoupDaysBS(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		DaysFromLastCouponBS = CoupDays(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		DaysFromSettleToNextCoupon = CoupDaysNC(SettleDate, MaturityDate, PaymentsPerYear, Basis)

		CouponPayment = (ParValue * AnnualRate) / PaymentsPerYear
		PeriodRate = RatePerPeriod(YieldToMaturity, PaymentsPerYear)
		NumTerminators = CoupNum(SettleDate, MaturityDate, PaymentsPerYear, Basis)
		Periods = (NumTerminators - 1) + (DaysFromSettleToNextCoupon / DaysFromLastCouponBS)

		If NumTerminators > 1 Then
			PriceRedemption = Redemption / pow((1 + PeriodRate), Periods)

			PriceCoupons = 0
			For CoupCounter = 1 To NumTerminators
				' Coupon k is discounted over k - 1 periods plus the fraction to the next coupon;
				' the last coupon shares the redemption's exponent.
				Periods = (CoupCounter - 1) + (DaysFromSettleToNextCoupon / DaysFromLastCouponBS)
				PriceCoupons = PriceCoupons + (CouponPayment / pow((1 + PeriodRate), Periods))
			Next CoupCounter

			' For example, a coupon of 3 with 60 of 180 days elapsed gives accrued interest of 1.
			AccruedInterestToSettle = (CouponPayment * DaysToTerminatorBS) / DaysFromLastCouponBS

			BondPrice = (PriceRedemption + PriceCoupons) - AccruedInterestToSettle
		Else
			PriceRedemption = (Redemption + CouponPayment) / (1 + ((DaysFromSettleToNextCoupon / DaysFromLastCouponBS) * PeriodRate))
			AccruedInterestToSettle = (CouponPayment * DaysToTerminatorBS) / DaysFromLastCouponBS
			BondPrice = PriceRedemption - AccruedInterestToSettle
		End If
	End Function

	Public Function pow(ByVal TheFirst As Double, ByVal TheSecond As Double) As Double
		'Exponentiation
		pow = Math.Pow(TheFirst, TheSecond)
		If Err.Number Then pow = -9999
	End Function
End Module
