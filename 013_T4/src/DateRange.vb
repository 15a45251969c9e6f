' Models an inclusive span of calendar days with an explicit empty flag, which Count, Expanded,
' Intersection, equality and ToString check before they use the dates. None of the operations
' shown assign the fields. Expanded, Intersection, Remove and Reversed return their result instead
' of changing either operand, and Normalized swaps the ends when the start falls after the end.
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)> _
Partial Public Class DateRange

    Private mdtStartDate As Date
    Private mdtEndDate As Date
    Private mbIsEmpty As Boolean

    Public Shared ReadOnly Empty As New DateRange
    ''' <summary>
    ''' Drops the time of day, so a value at 14:30 becomes the same day at 00:00.
    ''' </summary>
    Public Shared Function GetDate(pdtDate As Date) As Date
        Dim dtOut As New Date(pdtDate.Year, pdtDate.Month, pdtDate.Day, 0, 0, 0, 0)

        Return dtOut
    End Function

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mbIsEmpty
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            If mbIsEmpty Then Return 0

            ' Inclusive day count: start on the 1st and end on the 3rd gives 2 + 1 = 3. A reversed
            ' range gives zero or a negative number.
            Return (mdtEndDate - mdtStartDate).Days + 1
        End Get
    End Property
    Public ReadOnly Property StartDate As Date
        Get
            Return mdtStartDate
        End Get
    End Property
    Public ReadOnly Property EndDate As Date
        Get
            Return mdtEndDate
        End Get
    End Property
    ''' <summary>
    ''' returns true if the start date is before/equal the end date
    ''' </summary>
    Public ReadOnly Property IsNormal As Boolean
        Get
            Return mdtEndDate >= mdtStartDate
        End Get
    End Property
    Public Function Contains(pdtDate As Date) As Boolean
        ' Only the argument is truncated, and the stored ends are compared as they are. For a
        ' reversed range no date passes both checks, so the result is False.
        pdtDate = GetDate(pdtDate)

        If pdtDate < mdtStartDate Then Return False
        If pdtDate > mdtEndDate Then Return False

        Return True
    End Function
    Public Function Intersects(poRng As DateRange) As Boolean
        If Me.Contains(poRng.StartDate) Then Return True
        If Me.Contains(poRng.EndDate) Then Return True

        ' Catches this range lying wholly inside poRng, such as the 5th–6th inside the 1st–10th,
        ' where neither end of poRng falls in this range.
        If Me.StartDate >= poRng.StartDate AndAlso Me.EndDate <= poRng.EndDate Then
            Return True
        End If

        Return False
    End Function
    Public Function Expanded(pdtDate As Date) As DateRange
        Return Expanded(New DateRange(pdtDate, pdtDate))
    End Function
    Public Function Expanded(poRng As DateRange) As DateRange
        ' An empty side adds nothing, so the other range is returned as it is, and two empty
        ' ranges give this one back.
        If Me.IsEmpty AndAlso Not poRng.IsEmpty Then Return poRng
        If Not Me.IsEmpty AndAlso poRng.IsEmpty Then Return Me
        If Me.IsEmpty AndAlso poRng.IsEmpty Then Return Me

        ' Both ranges are put in start-before-end order so that the smaller start and larger end
        ' are meaningful. For example, 10th–5th expanded by 20th–20th gives 5th–20th.
        Dim dt1 As DateRange = Me.Normalized
        Dim dt2 As DateRange = poRng.Normalized

        Dim dtStart As Date
        Dim dtEnd As Date

        With dt1
            dtStart = If(dt2.StartDate.CompareTo(dt1.StartDate) < 0, dt2.StartDate, dt1.StartDate)
            dtEnd = If(dt2.EndDate.CompareTo(dt1.EndDate) > 0, dt2.EndDate, dt1.EndDate)
        End With

        Return New DateRange(dtStart, dtEnd)
    End Function
    Public Function Normalized() As DateRange
        If Not Me.IsNormal Then Return Me.Reversed

        Return Me
    End Function
    Public Function Reversed() As DateRange
        Return New DateRange(mdtEndDate, mdtStartDate)
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim oRng As DateRange = TryCast(obj, DateRange)
        If oRng Is Nothing Then Return False

        ' Two empty ranges are equal whatever dates they hold; otherwise both ends must match
        ' exactly.
        If oRng.mbIsEmpty AndAlso mbIsEmpty Then Return True

        If oRng.mdtStartDate <> mdtStartDate Then Return False
        If oRng.mdtEndDate <> mdtEndDate Then Return False

        Return True
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return mdtStartDate.GetHashCode Xor mdtEndDate.GetHashCode
    End Function
    Public Overrides Function ToString() As String
        If IsEmpty Then Return "<Empty>"

        ' The slash in this custom format is replaced by the current culture's date separator.
        Return String.Format("{0:MM/dd/yyyy} to {1:MM/dd/yyyy}", mdtStartDate, mdtEndDate)
    End Function
    Public Shared Function Intersection(poRng1 As DateRange, poRng2 As DateRange) As DateRange
        If poRng1.IsEmpty OrElse poRng2.IsEmpty OrElse Not poRng1.Intersects(poRng2) Then
            Return Empty
        End If

        ' The later start and the earlier end bound the overlap, so the 1st–10th with the 5th–20th
        ' gives the 5th–10th.
        Dim dtStart As Date = If(poRng1.StartDate > poRng2.StartDate, poRng1.StartDate, poRng2.StartDate)
        Dim dtEnd As Date = If(poRng1.EndDate < poRng2.EndDate, poRng1.EndDate, poRng2.EndDate)

        Return New DateRange(dtStart, dtEnd)
    End Function
    ''' <summary>
    ''' Removes any intersection from Range 1 if exists
    ''' result can be one, two (at ends), or zero (empty) date ranges
    ''' </summary>
    Public Shared Function Remove(r1 As DateRange, r2 As DateRange) As DateRange()
        If Not r1.Intersects(r2) Then Return {r1}

        Dim oL As New List(Of DateRange)
        ' The left piece ends the day before r2 starts and the right piece starts the day after r2
        ' ends, and each is kept only if it is in order. The 1st–10th minus the 4th–6th gives the
        ' 1st–3rd and the 7th–10th, and an r2 covering all of r1 gives an empty array.
        Dim oRTemp1 As New DateRange(r1.StartDate, r2.StartDate.AddDays(-1))

        If oRTemp1.IsNormal Then oL.Add(oRTemp1)

        Dim oRTemp2 As New DateRange(r2.EndDate.AddDays(1), r1.EndDate)

        If oRTemp2.IsNormal Then oL.Add(oRTemp2)

        Return oL.ToArray
    End Function
    Public Shared Operator =(poRng1 As DateRange, poRng2 As DateRange) As Boolean
        ' The same reference, including two Nothing values, counts as equal, and a single Nothing
        ' does not.
        If ReferenceEquals(poRng1, poRng2) Then Return True
        If poRng1 Is Nothing OrElse poRng2 Is Nothing Then Return False

        If poRng1.mbIsEmpty AndAlso poRng2.mbIsEmpty Then Return True

        If poRng1.mdtStartDate <> poRng2.mdtStartDate Then Return False
        If poRng1.mdtEndDate <> poRng2.mdtEndDate Then Return False

        Return True
    End Operator
    Public Shared Operator <>(poRng1 As DateRange, poRng2 As DateRange) As Boolean
        Return Not (poRng1 = poRng2)
    End Operator
End Class
