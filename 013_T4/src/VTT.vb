''' <summary>
''' Converts between tick values and counts of numerator-sized steps ("nums") for a spec whose step
''' size changes beyond given price limits. The constructor splits the spec on ";", reads the base
''' numerator and passes each P&gt; or P&lt; token to AddLimit, building a chain of VTTLimit nodes
''' rooted at mVTT. Every public conversion delegates to that root, which hands each neighbour a
''' position relative to the bound crossed.
''' </summary>
Public Class VTT
	Private Enum LimitDir
		GreaterThan	= 0
		LessThan	= 1
	End Enum
	''' <summary>
	''' Each node holds one step size in mNumerator and, on each side, a tick bound relative to its
	''' own origin where a neighbour takes over. mLeftNums and mRightNums are the step counts at
	''' those bounds. A MinValue or MaxValue bound means there is no neighbour on that side.
	''' </summary>
	Private Class VTTLimit
		Private mLeft As VTTLimit = Nothing
		Private mRight As VTTLimit = Nothing
		Private mNumerator As Integer
		Private mLeftLimit As Integer
		Private mRightLimit As Integer
		Private mLeftNums As Integer
		Private mRightNums As Integer

		Public Sub New(ByVal num As Integer)
			mNumerator = num
			mLeftLimit = Integer.MinValue
			mRightLimit = Integer.MaxValue
			mLeftNums = Integer.MinValue
			mRightNums = Integer.MaxValue
		End Sub

		''' <summary>
		''' A GreaterThan neighbour has a left bound of 1 and a LessThan neighbour a right bound of
		''' 1. A neighbour is only entered with a positive or a negative offset respectively, so it
		''' never crosses that bound.
		''' </summary>
		Private Sub New(ByVal dir As LimitDir, ByVal num As Integer)
			mNumerator = num
			If (dir = LimitDir.GreaterThan) Then
				mLeftLimit = 1
				mRightLimit = Integer.MaxValue
				mLeftNums = 1
				mRightNums = Integer.MaxValue
			Else
				mLeftLimit = Integer.MinValue
				mRightLimit = 1
				mLeftNums = Integer.MinValue
				mRightNums = 1
			End If
		End Sub

		''' <summary>
		''' The limit is in ticks relative to this node. A limit past the existing bound is passed
		''' on to the neighbour, made relative to that bound. A limit inside the bound splits the
		''' region: a new node covers the stretch from the new limit to the old bound, and the old
		''' neighbour hangs after it.
		''' </summary>
		Public Sub AddLimit(ByVal dir As LimitDir, ByVal limit As Integer, ByVal num As Integer)
			If (dir = LimitDir.GreaterThan) Then
				If (Me.mRightLimit = Integer.MaxValue) Then
					Me.mRightLimit = limit
					Me.mRightNums = Me.mRightLimit \ Me.mNumerator
					Me.mRight = New VTTLimit(dir, num)
				ElseIf limit > Me.mRightLimit Then
					Me.mRight.AddLimit(dir, limit - Me.mRightLimit, num)
				Else
					Dim tmp As VTTLimit = Me.mRight
					Me.mRight = New VTTLimit(dir, num)
					Me.mRight.mRightLimit = Me.mRightLimit - limit
					Me.mRight.mRightNums = Me.mRight.mRightLimit \ Me.mRight.mNumerator
					Me.mRightLimit = limit
					Me.mRightNums = Me.mRightLimit \ Me.mNumerator
					Me.mRight.mRight = tmp
				End If
			Else
				If (Me.mLeftLimit = Integer.MinValue) Then
					Me.mLeftLimit = limit
					Me.mLeftNums = Me.mLeftLimit \ Me.mNumerator
					Me.mLeft = New VTTLimit(dir, num)
				ElseIf (limit < Me.mLeftLimit) Then
					Me.mLeft.AddLimit(dir, limit - Me.mLeftLimit, num)
				Else
					Dim tmp As VTTLimit = Me.mLeft
					Me.mLeft = New VTTLimit(dir, num)
					Me.mLeft.mLeftLimit = Me.mLeftLimit - limit
					Me.mLeft.mLeftNums = Me.mLeft.mLeftLimit \ Me.mLeft.mNumerator
					Me.mLeftLimit = limit
					Me.mLeftNums = Me.mLeftLimit \ Me.mNumerator
					Me.mLeft.mLeft = tmp
				End If
			End If
		End Sub

		''' <summary>
		''' Counts steps up to each crossed bound, then recurses with the remaining ticks. With
		''' numerator 1 and a GreaterThan limit at 10 with numerator 5, 20 ticks give 10 \ 1 = 10
		''' plus 10 \ 5 = 2, which is 12. Integer division drops partial steps.
		''' </summary>
		Public Function GetNums(ByVal ticks As Integer) As Integer
			If ticks > mRightLimit Then
				Return mRightNums + mRight.GetNums(ticks - mRightLimit)
			ElseIf ticks < mLeftLimit Then
				Return mLeftNums + mLeft.GetNums(ticks - mLeftLimit)
			End If
			Return ticks \ mNumerator
		End Function

		''' <summary>
		''' Inverse walk over the same chain: in that example, 12 nums give 10 + 2 * 5 = 20 ticks.
		''' </summary>
		Public Function GetTicks(ByVal nums As Integer) As Integer
			If nums > mRightNums Then
				Return mRightLimit + mRight.GetTicks(nums - mRightNums)
			ElseIf nums < mLeftNums Then
				Return mLeftLimit + mLeft.GetTicks(nums - mLeftNums)
			End If
			Return nums * mNumerator
		End Function

		Public Function GetNumeratorForTicks(ByVal ticks As Integer) As Integer
			If ticks > mRightLimit Then
				Return mRight.GetNumeratorForTicks(ticks - mRightLimit)
			ElseIf ticks < mLeftLimit Then
				Return mLeft.GetNumeratorForTicks(ticks - mLeftLimit)
			End If
			Return mNumerator
		End Function

		Public Function GetNumeratorForNums(ByVal nums As Integer) As Integer
			If nums > mRightNums Then
				Return mRight.GetNumeratorForNums(nums - mRightNums)
			ElseIf nums < mLeftNums Then
				Return mLeft.GetNumeratorForNums(nums - mLeftNums)
			End If
			Return mNumerator
		End Function
	End Class

	Public Sub New(ByVal psVTT As String)
		Me.New(psVTT, "", 1)
	End Sub

	'' psVTT -- VTT spec
	'' psPriceCode -- 3-character price spec that identifies what denominator limits are in
	'' piDenominator -- denominator that strike-price to ticks conversions are done in
	Public Sub New(ByVal psVTT As String, ByVal psPriceCode As String, ByVal piDenominator As Integer)
		Dim tstrVTT() As String
		Dim limprice As Double
		Dim item As Double
		Dim limit As Integer, limwhole As Integer
		Dim i As Integer
		Dim tstrCond() As String
		mSpec = psVTT
		Try

			tstrVTT = psVTT.Split(New Char() {";"c})

			If tstrVTT.Length > 0 Then
				' get first numerator
				If Not Double.TryParse(tstrVTT(0), item) Then
					mIsValid = False
					Throw New ArgumentException(String.Format("'{0}' is an invalid numerator format. VTT: '{1}'", tstrVTT(0), psVTT))
				End If
				limit = Convert.ToInt32(item * piDenominator)
				mVTT = New VTTLimit(limit)
				' now handle limits
				For i = 1 To tstrVTT.Length - 1
					' Each later token must read P>price=numerator or P<price=numerator. A token
					' without exactly one "=" is skipped, Substring(2) strips the condition, and
					' ConvertPrice turns the price into ticks.
					tstrCond = tstrVTT(i).Split(New Char() {"="c})
					If tstrCond.Length = 2 Then
						If Not Double.TryParse(tstrCond(0).Substring(2), limprice) Then
							mIsValid = False
							Throw New ArgumentException(String.Format("'{0}' is an invalid price limit format. VTT: '{1}'", tstrCond(0).Substring(2), psVTT))
						End If
						If Not Double.TryParse(tstrCond(1), item) Then
							mIsValid = False
							Throw New ArgumentException(String.Format("'{0}' is an invalid numerator format. VTT: '{1}'", tstrCond(1), psVTT))
						End If
						limwhole = T4.PriceConversion.ConvertPrice(limprice, psPriceCode, piDenominator)
						limit = Convert.ToInt32(item * piDenominator)
						If (tstrCond(0).ToUpper().StartsWith("P>")) Then
							Me.mVTT.AddLimit(LimitDir.GreaterThan, limwhole, limit)
						ElseIf (tstrCond(0).ToUpper().StartsWith("P<")) Then
							Me.mVTT.AddLimit(LimitDir.LessThan, limwhole, limit)
						Else
							mIsValid = False
							Throw New ArgumentException(String.Format("'{0}' is an invalid condition format. Expected 'P>' or 'P<'. VTT: '{1}'", tstrCond(0), psVTT))
						End If
					End If
				Next i
			End If

			mIsValid = True

		Catch ex As Exception
			mIsValid = False
			Trace.WriteLine(String.Format("VTT.New(), Error: {0}", ex), "Error")
		End Try

		' Any parse error, an empty spec included, ends here with a root of numerator 1, so the
		' conversions still answer one num per tick.
		If mIsValid = False Then
			Trace.WriteLine(String.Format("VTT.New(), VTT spec was not parsed sucessfully: psVTT: {0}", psVTT), "EMail")
			mVTT = New VTTLimit(1)
		End If
	End Sub

	Public Overrides Function ToString() As String
		Return mSpec
	End Function

	Public ReadOnly Property Spec() As String
		Get
			Return mSpec
		End Get
	End Property

	Public ReadOnly Property IsValid() As Boolean
		Get
			Return mIsValid
		End Get
	End Property

	Private mSpec As String
	Private mIsValid As Boolean
	Private mVTT As VTTLimit

	Public Function TicksToNums(ByVal ticks As Integer) As Integer
		Return mVTT.GetNums(ticks)
	End Function

	Public Function NumsToTicks(ByVal nums As Integer) As Integer
		Return mVTT.GetTicks(nums)
	End Function

	Public Function GetNumeratorForTicks(ByVal ticks As Integer) As Integer
		Return mVTT.GetNumeratorForTicks(ticks)
	End Function

	Public Function GetNumeratorForNums(ByVal nums As Integer) As Integer
		Return mVTT.GetNumeratorForNums(nums)
	End Function

	''' <summary>
	''' Passing through nums snaps the result to the step grid of the region it lands in: in the
	''' GetNums example, AddNums(20, 1) gives NumsToTicks(13) = 10 + 3 * 5 = 25.
	''' </summary>
	Public Function AddNums(ByVal ticks As Integer, ByVal nums As Integer) As Integer
		Return NumsToTicks(TicksToNums(ticks) + nums)
	End Function
End Class
