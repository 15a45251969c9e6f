Imports System.Reflection

''' <summary>
''' Flags enum: test NoCache with (value And NoCache) &lt;&gt; 0, not with equality.
''' </summary>
<Obfuscation(Feature:="renaming", Exclude:=True)> _
<Flags()> _
Public Enum ChartDataResponseFlags
 Empty = 0
 NoCache = 1	 'Indicates that exact data was not returned (i.e, different intraday segmentation).  If this is set and ChartDataType < Day, no cache should be used because it's probably unadjusted for splits, etc.
 NoDiskCache = NoCache
End Enum
