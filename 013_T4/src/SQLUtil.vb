''' <summary>
''' Formats values as SQL literals for building statements: dates as quoted invariant-culture 'dd
''' MMM yyyy HH:mm:ss.fff', times as 'HH:mm:ss', and GUID strings quoted with embedded quotes
''' doubled, where Nothing or "" gives NULL. ValidateDateRange clamps a date to the range 1 Jan 1753
''' to 31 Dec 9999 23:59:59, so a year-1600 date becomes 1 Jan 1753.
''' </summary>
Public Class SQLUtil
 Public Shared Function FormatSQLDateTime(ByVal pdDate As Date) As String
  ' Date.MinValue (zero ticks) is written as NULL. The month name follows the invariant culture.
  If pdDate.Ticks > 0 Then
   Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "'{0:dd MMM yyyy HH:mm:ss.fff}'", pdDate)
  Else
   Return "NULL"
  End If
 End Function
 Public Shared Function FormatSQLTime(ByVal pdDate As Date) As String
  If pdDate.Ticks > 0 Then
   Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "'{0:HH:mm:ss}'", pdDate)
  Else
   Return "NULL"
  End If
 End Function
 Public Shared Function FormatSQLGuid(ByVal psGUID As String) As String
  If psGUID <> "" Then
   Return String.Format("'{0}'", psGUID.Replace("'", "''"))
  Else
   Return "NULL"
  End If
 End Function
 Public Shared Function ValidateDateRange(ByVal pdDate As Date) As Date
  If pdDate < #1/1/1753 12:00:00 AM# Then
   Return #1/1/1753 12:00:00 AM#
  ElseIf pdDate > #12/31/9999 11:59:59 PM# Then
   Return #12/31/9999 11:59:59 PM#
  Else
   Return pdDate
  End If
 End Function
End Class
