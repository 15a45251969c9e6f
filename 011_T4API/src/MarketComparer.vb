' Orders Market objects for sorting by expiry date, then Details, then contract type, then
' strategy type. When strategy types match, legs are compared pairwise by their markets' expiry
' and Details, and then by leg count. Details are compared as numbers when both parse, and as
' strings otherwise. Nothing sorts after any market. The untyped Compare converts its arguments
' and hands them to the typed one.
Option Strict On

Imports System.Globalization

'// IComparer is required to sort the market list in GetAllMarketsNoCacheCascade.
Class MarketComparer
    Implements IComparer(Of Market), IComparer
    Public Function Compare(ByVal x As Market, ByVal y As Market) As Integer Implements System.Collections.Generic.IComparer(Of Market).Compare
        Dim lResult As Integer = 0
        ' The same reference, including both being Nothing, counts as equal.
        If x Is y Then
            lResult = 0
        ElseIf (x IsNot Nothing) AndAlso (y IsNot Nothing) Then
            lResult = x.ExpiryDate.CompareTo(y.ExpiryDate)
            If lResult = 0 Then
                ' A NumberFormatInfo built with its default constructor uses invariant formatting,
                ' so parsing does not depend on the machine's culture.
                Dim lNumberStyles As NumberFormatInfo = New NumberFormatInfo()
                Dim lFirstNumber As Double
                Dim lSecondNumber As Double
                ' Numeric comparison keeps "9.5" before "10", which string comparison would
                ' reverse.
                If Double.TryParse(x.Details, NumberStyles.Any, lNumberStyles, lFirstNumber) AndAlso Double.TryParse(y.Details, NumberStyles.Any, lNumberStyles, lSecondNumber) Then
                    lResult = lFirstNumber.CompareTo(lSecondNumber)
                Else
                    lResult = x.Details.CompareTo(y.Details)
                End If
                If lResult = 0 Then
                    lResult = x.ContractType.CompareTo(y.ContractType)
                    If lResult = 0 Then
                        If x.StrategyType = y.StrategyType Then
                            Dim lLegMarketExpiry As Integer
                            Dim lLegLegMarketExpiry As Integer
                            Dim lIndex As Integer = 0
                            ' Only the legs the two markets have in common are compared. A pair
                            ' where either leg is Nothing leaves the result at zero and moves to
                            ' the next index.
                            While lIndex < Math.Min(x.Legs.Count, y.Legs.Count)
                                If x.Legs(lIndex) IsNot Nothing AndAlso y.Legs(lIndex) IsNot Nothing Then
                                    lLegMarketExpiry = x.Legs(lIndex).Market.ExpiryDate
                                    lLegLegMarketExpiry = y.Legs(lIndex).Market.ExpiryDate
                                    lResult = lLegMarketExpiry.CompareTo(lLegLegMarketExpiry)
                                    If lResult = 0 Then
                                        ' Leg Details use the same rule as the top level: numeric
                                        ' if both parse, otherwise string.
                                        If Double.TryParse(x.Legs(lIndex).Market.Details, NumberStyles.Any, lNumberStyles, lFirstNumber) AndAlso _
                                            Double.TryParse(y.Legs(lIndex).Market.Details, NumberStyles.Any, lNumberStyles, lSecondNumber) Then
                                            lResult = lFirstNumber.CompareTo(lSecondNumber)
                                        Else
                                            lResult = x.Legs(lIndex).Market.Details.CompareTo(y.Legs(lIndex).Market.Details)
                                        End If
                                    End If
                                End If
                                If lResult <> 0 Then
                                    Exit While
                                End If
                                lIndex += 1
                            End While
                            If lResult = 0 Then
                                ' If every shared leg ties, fewer legs sorts first; for example, 2
                                ' legs against 3 gives -1.
                                lResult = x.Legs.Count.CompareTo(y.Legs.Count)
                            End If
                        Else
                            lResult = x.StrategyType.CompareTo(y.StrategyType)
                        End If
                    End If
                End If
            End If
        ElseIf x IsNot Nothing Then
            ' A market sorts before Nothing.
            lResult = -1
        ElseIf y IsNot Nothing Then
            lResult = 1
        Else
            Throw New Exception(Me.ToString + "Compare Error - Neither object a market.")
        End If
        Return lResult
    End Function

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' TryCast turns any argument that is not a Market into Nothing, so such objects sort after
        ' markets.
        Return Compare(TryCast(x, Market), TryCast(y, Market))
    End Function
End Class
