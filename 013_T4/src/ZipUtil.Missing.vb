Partial Public Class ZipUtil

	''' <summary>
	''' zlib's uLong lengths are 32 bits on Windows but pointer-sized on Unix (64 bits on a 64-bit
	''' machine), where they go as IntPtr.
	''' </summary>
	Private Declare Function CompressUnix Lib "zlib1" Alias "compress" (ByVal Dest() As Byte, ByRef destLen As IntPtr, ByVal Src() As Byte, ByVal srcLen As IntPtr) As Int32

	Private Declare Function UncompressUnix Lib "zlib1" Alias "uncompress" (ByVal Dest() As Byte, ByRef destLen As IntPtr, ByVal Src() As Byte, ByVal srcLen As IntPtr) As Int32

	Private Shared ReadOnly mbUnix As Boolean = (Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX)

	Private Shared Function ZlibCompress(ByVal Dest() As Byte, ByRef destLen As Int32, ByVal Src() As Byte) As Int32
		If Not mbUnix Then Return Compress(Dest, destLen, Src, Src.Length)
		Dim lpLen As New IntPtr(destLen)
		ZlibCompress = CompressUnix(Dest, lpLen, Src, New IntPtr(Src.Length))
		destLen = lpLen.ToInt32()
	End Function

	Private Shared Function ZlibUncompress(ByVal Dest() As Byte, ByRef destLen As Int32, ByVal Src() As Byte) As Int32
		If Not mbUnix Then Return Uncompress(Dest, destLen, Src, Src.Length)
		Dim lpLen As New IntPtr(destLen)
		ZlibUncompress = UncompressUnix(Dest, lpLen, Src, New IntPtr(Src.Length))
		destLen = lpLen.ToInt32()
	End Function

End Class
