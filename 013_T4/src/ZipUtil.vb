Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices


''' <summary>
''' Wraps compress and uncompress from the native zlib1 library, which must be loadable from the
''' process search path.
''' </summary>
Public Class ZipUtil

	' zlibStatus: return value codes from zlib
	' Version: 2001-Mar-05
	<ObfuscationAttribute(Feature:="renaming", Exclude:=True)> _
	Private Enum zlibStatus
		' Status code values returned by zlib methods are negative if an error occurred, zero for success, and positive if an event occurred. 

		' Zlib library status codes
		OK = 0		 ' good status 
		StreamEnd = 1	' end of stream reached 
		NeedDict = 2	 ' need to call SetDictionary() 
		' Runtime error status codes
		ErrNo = -1	   ' file operation error 
		StreamError = -2  ' inconsistent stream or bad compression level 
		DataError = -3	' input data corrupted 
		MemError = -4	 ' memory allocation error 
		BufError = -5	 ' buffer size error 
		VersionError = -6 ' incompatible zlib version 
	End Enum 'zlibStatus

	''' <summary>
	''' destLen is in/out: on entry it is the capacity of Dest, on return the number of bytes
	''' written.
	''' </summary>
	Private Declare Function Compress Lib "zlib1" Alias "compress" (ByVal Dest() As Byte, ByRef destLen As Int32, ByVal Src() As Byte, ByVal srcLen As Int32) As Int32

	Private Declare Function Uncompress Lib "zlib1" Alias "uncompress" (ByVal Dest() As Byte, ByRef destLen As Int32, ByVal Src() As Byte, ByVal srcLen As Int32) As Int32

	''' <summary>
	''' Buffer size is piDestLen + Max(1000, piDestLen / 10). The default 8000 gives 9000 bytes
	''' and 20000 gives 22000. Output larger than this returns BufError and throws. pbSrc must
	''' not be Nothing.
	''' </summary>
	Public Shared Function UncompressBytes(ByVal pbSrc() As Byte, Optional ByVal piDestLen As Int32 = 8000, Optional ByVal pbIgnoreDataErrors As Boolean = False) As Byte()

		' if the bytes being uncompressed are going to be stored in a string with piDestLen length, make the destination temp array
		' slightly bigger to account for the possibility that the length to store (from the Uncompress() function) may be an
		' unexpectedly large number of bytes -- some older Sportsbook customers built on 386 computers which had an alignment 
		' bug where string lengths were 8080 instead of 8000 characters, and this allows us to read the data back successfully.
		Dim liDestLen As Int32 = piDestLen + Math.Max(1000, CInt(piDestLen / 10))

		' A VB array's bound is its last index, so the array length equals liDestLen.
		Dim lbDest(liDestLen - 1) As Byte

		' uncompress the string
		Dim loStatus As zlibStatus = zlibStatus.OK

		' note the use of procedures by reference here - that's why we're using ByRef destLen
		loStatus = ZlibUncompress(lbDest, liDestLen, pbSrc)

		' handle possible return values from Uncompress()
		If (loStatus = zlibStatus.OK) Or (pbIgnoreDataErrors And (loStatus = zlibStatus.DataError)) Then
			' success: resize the array and update the string being returned
			ReDim Preserve lbDest(liDestLen - 1)
			' The array is trimmed to the length zlib reported. When pbIgnoreDataErrors is
			' set, a DataError result is returned the same way.
			Return lbDest
		Else
			' The enum's ToString gives the status name, e.g. "BufError". An unlisted code
			' shows as its number.
			Throw New Exception("zlib::uncompress returned " & loStatus.ToString)
		End If

	End Function

	''' <summary>
	''' Capacity comes from piDestLen, not from pbSrc. With the default 8000 the compressed
	''' result must fit in 9000 bytes, otherwise BufError is thrown.
	''' </summary>
	Public Shared Function CompressBytes(ByVal pbSrc() As Byte, Optional ByVal piDestLen As Int32 = 8000) As Byte()

		' if the string being compressed is going to be stored in a string with piDestLen length, make the destination temp array
		' slightly bigger to account for the possibility that the length to store (from the Compress() function) may be an
		' unexpectedly large number of bytes -- some older Sportsbook customers built on 386 computers which had an alignment 
		' bug where string lengths were 8080 instead of 8000 characters, and this allows us to read the data back successfully.
		Dim liDestLen As Int32 = piDestLen + Math.Max(1000, CInt(piDestLen / 10))

		Dim lbDest(liDestLen - 1) As Byte

		' compress the string
		Dim loStatus As zlibStatus

		' note the use of procedures by reference here - that's why we're using ByRef liDestLen
		loStatus = ZlibCompress(lbDest, liDestLen, pbSrc)

		' handle possible return values from Compress()
		If (loStatus = zlibStatus.OK) Then
			' Trims to the compressed size zlib wrote back through liDestLen.
			ReDim Preserve lbDest(liDestLen - 1)
			Return lbDest
		Else
			Throw New Exception("zlib::compress returned " & loStatus.ToString)
		End If

	End Function

End Class
