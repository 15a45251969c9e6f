Imports System.Text

''' <summary>
''' Maps byte values to characters through code page 1252 even when the machine's default ANSI code
''' page differs. Only SafeChr and SafeAsc switch paths: when the default is already 1252 they fall
''' back to plain Chr and Asc.
''' </summary>
Public Class ByteUtil

	Shared Sub New()
		If System.Text.Encoding.Default.CodePage <> 1252 Then
			SafeEncoding = System.Text.Encoding.GetEncoding(1252)
			Trace.WriteLine(String.Format("ByteUtil.New(), Using SafeEncoding. Default system codepage: {0}", System.Text.Encoding.Default.CodePage), "Warning")
		Else
			SafeEncoding = Nothing
		End If
	End Sub

	''' <summary>
	''' Builds the digits recursively, most significant first: the quotient by 36 is converted, then
	''' the remainder is appended as 0-9 or A-Z. For 100, 100 \ 36 = 2 and 100 Mod 36 = 28, which
	''' becomes Chr(65 + 18) = "S", giving "2S". Negative values skip both branches and come back as
	''' their decimal text.
	''' </summary>
	Public Shared Function ToBase36(ByVal piValue As Integer) As String
		If piValue >= 36 Then
			Dim i As Integer
			Dim tmp As String = ToBase36(piValue \ 36)
			i = piValue Mod 36
			If i > 9 Then
				Return tmp & Chr(65 + i - 10)
			Else
				Return tmp & i
			End If
		ElseIf piValue > 9 Then
			Return Chr(65 + piValue - 10)
		Else
			Return piValue
		End If
	End Function

	''' <summary>
	''' Weights each character by 36 raised to its distance from the right end. Digits use their own
	''' value and any other character uses Asc - 55, so "A" is 10 and only uppercase letters reverse
	''' ToBase36. For "2S", 2 * 36 + (83 - 55) = 100. An empty string gives 0.
	''' </summary>
	Public Shared Function FromBase36(ByVal psValue As String) As Integer
		Dim pow As Integer
		Dim tmp As String
		pow = 0
		For i As Integer = 0 To psValue.Length - 1
			tmp = psValue.Substring(i, 1)
			If IsNumeric(tmp) Then
				pow = pow + Convert.ToInt32(tmp) * Convert.ToInt32(Math.Pow(36, psValue.Length - i - 1))
			Else
				pow = pow + (Asc(tmp) - 55) * Convert.ToInt32(Math.Pow(36, psValue.Length - i - 1))
			End If
		Next
		Return pow
	End Function

	''' <summary>
	''' Each base-224 digit is written as the character with code 32 + digit, so codes 32 to 255
	''' carry digits and code 31 is free to act as a leading minus sign. For 500, 500 \ 224 = 2 and
	''' 500 Mod 224 = 52, giving codes 34 and 84. Math.Abs throws OverflowException for
	''' Integer.MinValue.
	''' </summary>
	Public Shared Function ToBase224(ByVal piValue As Integer) As String
		If piValue < 0 Then
			Return SafeChr(31) & ToBase224(Math.Abs(piValue))
		ElseIf piValue >= 224 Then
			Dim i As Integer
			Dim tmp As String = ToBase224(piValue \ 224)
			i = piValue Mod 224

			Return tmp & SafeChr(32 + i)
		Else
			Return SafeChr(32 + piValue)
		End If
	End Function

	Public Shared Function ToBase224(ByVal plValue As Long) As String
		If plValue < 0 Then
			Return SafeChr(31) & ToBase224(Math.Abs(plValue))
		ElseIf plValue >= 224 Then
			Dim i As Long
			Dim tmp As String = ToBase224(plValue \ 224)
			i = plValue Mod 224

			Return tmp & SafeChr(32 + Convert.ToInt32(i))
		Else
			Return SafeChr(32 + Convert.ToInt32(plValue))
		End If
	End Function

	''' <summary>
	''' Reverses ToBase224. A leading code 31 sets the sign and is removed, then each character adds
	''' (code - 32) times 224 raised to its distance from the right end. Codes 34 and 84 give 2 *
	''' 224 + 52 = 500.
	''' </summary>
	Public Shared Function FromBase224(ByVal psValue As String) As Long
		Dim lngPow As Long
		Dim sign As Integer
		Dim tmp As String

		sign = 1
		If psValue.StartsWith(SafeChr(31)) Then
			sign = -1
			psValue = psValue.Remove(0, 1)
		End If
		lngPow = 0
		For i As Integer = 0 To psValue.Length - 1
			tmp = psValue.Substring(i, 1)
			lngPow = lngPow + (SafeAsc(tmp) - 32) * Convert.ToInt64(Math.Pow(224, psValue.Length - i - 1))
		Next
		Return sign * lngPow
	End Function

	''' <summary>
	''' On the code page 1252 path, Convert.ToByte throws OverflowException for values outside 0 to
	''' 255.
	''' </summary>
	Public Shared Function SafeChr(ByVal piAsc As Integer) As String
		If SafeEncoding Is Nothing Then
			Return Chr(piAsc)
		Else
			Dim bytes() As Byte

			ReDim bytes(0)
			bytes(0) = Convert.ToByte(piAsc)
			Return SafeEncoding.GetString(bytes)
		End If
	End Function

	''' <summary>
	''' Returns the first byte of the character's code page 1252 encoding. An empty string throws on
	''' both paths.
	''' </summary>
	Public Shared Function SafeAsc(ByVal psChar As String) As Integer
		If SafeEncoding Is Nothing Then
			Return Asc(psChar)
		Else
			Dim bytes() As Byte

			bytes = SafeEncoding.GetBytes(psChar)
			Return Convert.ToInt32(bytes(0))
		End If
	End Function

	Private Shared ReadOnly SafeEncoding As System.Text.Encoding = Nothing

	''' <summary>
	''' Only ThreeState.True gives True; every other value gives False.
	''' </summary>
	Public Shared Function ThreeStateToBoolean(ByVal penState As ThreeState) As Boolean
		Return penState = ThreeState.True
	End Function

	Public Shared Function BooleanToThreeState(ByVal pbBool As Boolean) As ThreeState
		If pbBool Then Return ThreeState.True
		Return ThreeState.False
	End Function

	''' <summary>
	''' The shift binds tighter than Or, so the high byte fills bits 8 to 15 and the low byte bits 0
	''' to 7: 12h and 34h give 1234h. A high byte of 80h or more sets the sign bit and makes the
	''' Short negative.
	''' </summary>
	Public Shared Function ShtMakeWord(ByVal loWord As Byte, ByVal hiWord As Byte) As Short
		Return CShort(hiWord) << 8 Or loWord And &HFFS
	End Function

	Public Shared Function ShtLoWord(ByVal word As Short) As Byte
		Return (word And &HFF)
	End Function

	Public Shared Function ShtHiWord(ByVal word As Short) As Byte
		Return ((word >> 8) And &HFF)
	End Function

	''' <summary>
	''' Masking loWord with the Integer literal FFFFh removes its sign extension, which would
	''' otherwise set every high bit. Low -1 and high 1 give 1FFFFh = 131071.
	''' </summary>
	Public Shared Function IntMakeWord(ByVal loWord As Short, ByVal hiWord As Short) As Integer
		Return CInt(hiWord) << 16 Or loWord And &HFFFF
	End Function

	''' <summary>
	''' Shifting left and then arithmetically right by 16 keeps only the low 16 bits, sign-extended,
	''' so 1FFFFh gives -1.
	''' </summary>
	Public Shared Function IntLoWord(ByVal word As Integer) As Short
		Return ((word << 16) >> 16)
	End Function

	Public Shared Function IntHiWord(ByVal word As Integer) As Short
		Return (word >> 16)
	End Function

	Public Shared Function LngMakeWord(ByVal loWord As Integer, ByVal hiWord As Integer) As Long
		Return CLng(hiWord) << 32 Or loWord And &HFFFFFFFFL
	End Function

	Public Shared Function LngLoWord(ByVal word As Long) As Integer
		Return ((word << 32) >> 32)
	End Function

	Public Shared Function LngHiWord(ByVal word As Long) As Integer
		Return (word >> 32)
	End Function


#Region "These are all basic number conversions."

	'Number of bits in a byte.
	Public Const BytesToBitsMulitiplier As Double = 8
	'Number of kBits in a byte.
	Public Const BytesTokBitsMulitiplier As Double = 0.0078125
	'Number of mBits in byte.
	Public Const BytesTomBitsMulitiplier As Double = 0.00000762939453125

	'Number of bits in a byte.
	Public Shared Function BytesToBits(ByVal pdblBytes As Double) As Double
		Return pdblBytes * BytesToBitsMulitiplier
	End Function

	'Number of kBits in a byte.
	Public Shared Function BytesTokBits(ByVal pdblBytes As Double) As Double
		' 0.0078125 is 8 / 1024, so 128 bytes give 1 kBit.
		Return pdblBytes * BytesTokBitsMulitiplier
	End Function

	'Number of mBits in byte.
	Public Shared Function BytesTomBits(ByVal pdblBytes As Double) As Double
		' 0.00000762939453125 is 8 / 1048576, so 131072 bytes give 1 mBit.
		Return pdblBytes * BytesTomBitsMulitiplier
	End Function

	'Number of Bytes in Bits.
	Public Shared Function BitsToBytes(ByVal pdblBits As Double) As Double
		Return pdblBits / BytesToBitsMulitiplier
	End Function

	'Number of Bytes in kBits.
	Public Shared Function kBitsToBytes(ByVal pdblkBits As Double) As Double
		Return pdblkBits / BytesTokBitsMulitiplier
	End Function

	'Number of Bytes in mBits.
	Public Shared Function mBitsToBytes(ByVal pdblmBits As Double) As Double
		Return pdblmBits / BytesTomBitsMulitiplier
	End Function

#End Region

End Class
