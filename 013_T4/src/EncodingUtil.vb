' Writes and reads integers in a variable-length format of seven bits per byte, least significant
' group first, where a set high bit means another byte follows. Each encoder has an array form and
' a BinaryWriter form that produce the same bytes. Each array decoder wraps the array in a
' read-only stream and passes it to the BinaryReader form. Negative numbers go through their
' unsigned two's-complement pattern, so -1 takes five bytes as an Integer and ten as a Long.
Imports System.IO

Public NotInheritable Class EncodingUtil
    Private Sub New()
    End Sub
    Public Shared Function Encode7BitInt(value As Integer) As Byte()
        Dim bytes As New List(Of Byte)()
        Dim val As UInt32

        If value >= 0 Then
            val = Convert.ToUInt32(value)
        Else
            ' Keeps the low 31 bits and sets bit 31, which rebuilds the two's-complement pattern
            ' as an unsigned value, so -1 becomes &HFFFFFFFF.
            val = CUInt(value And &H7FFFFFFFL)
            val = val Or &H80000000UI
        End If


        While val >= &H80UI
            ' Emits the low seven bits with the continuation flag. For 300 (&H12C) this gives
            ' &HAC, then val becomes 2 and the last byte is &H02.
            bytes.Add(CByte((val Or &H80UI) And &HFFUI))
            val = val >> 7
        End While

        bytes.Add(CByte(val And &HFFUI))

        Return bytes.ToArray()

    End Function
    Public Shared Sub Encode7BitInt(value As Integer, writer As BinaryWriter)
        Dim val As UInt32

        If value >= 0 Then
            val = Convert.ToUInt32(value)
        Else
            val = CUInt(value And &H7FFFFFFFL)
            val = val Or &H80000000UI
        End If


        While val >= &H80UI
            writer.Write(CByte((val Or &H80UI) And &HFFUI))
            val = val >> 7
        End While

        writer.Write(CByte(val))

    End Sub
    Public Shared Function Decode7BitInt(bytes As Byte()) As Integer
        Using oMs As New MemoryStream(bytes, False)
            Using oRdr As New BinaryReader(oMs)
                ' Reading stops at the first byte without the high bit and ignores any later
                ' bytes. A truncated array makes ReadByte throw EndOfStreamException.
                Return Decode7BitInt(oRdr)
            End Using
        End Using
    End Function
    Public Shared Function Decode7BitInt(rdr As BinaryReader) As Integer
        Dim result As Integer = 0
        Dim offset As Integer = 0
        Dim byteValue As Byte

        Do
            byteValue = rdr.ReadByte()
            ' Each group is shifted into place. The fifth byte lands at offset 28 and supplies the
            ' top four bits, which brings back the sign.
            result = result Or ((byteValue And &H7F) << offset)
            offset += 7
        Loop While (byteValue And &H80) <> 0

        Return result
    End Function
    Public Shared Function Encode7BitLong(value As Long) As Byte()
        Dim bytes As New List(Of Byte)()
        Dim val As UInt64

        If value >= 0 Then
            val = Convert.ToUInt64(value)
        Else
            val = Convert.ToUInt64(value And Int64.MaxValue)
            val = val Or &H8000000000000000UL
        End If


        While val >= &H80UL
            bytes.Add(CByte((val Or &H80UL) And &HFFUL))
            val = val >> 7
        End While

        bytes.Add(CByte(val))

        Return bytes.ToArray()

    End Function
    Public Shared Sub Encode7BitLong(value As Long, writer As BinaryWriter)
        Dim val As UInt64

        If value >= 0 Then
            val = Convert.ToUInt64(value)
        Else
            val = Convert.ToUInt64(value And Int64.MaxValue)
            val = val Or &H8000000000000000UL
        End If


        While val >= &H80UL
            writer.Write(CByte((val Or &H80UL) And &HFFUL))
            val = val >> 7
        End While

        writer.Write(CByte(val))

    End Sub
    Public Shared Function Decode7BitLong(bytes As Byte()) As Long
        Using oMs As New MemoryStream(bytes, False)
            Using oRdr As New BinaryReader(oMs)
                Return Decode7BitLong(oRdr)
            End Using
        End Using
    End Function
    Public Shared Function Decode7BitLong(rdr As BinaryReader) As Long
        Dim result As Long = 0L
        Dim offset As Integer = 0
        Dim byteValue As Byte

        Do
            byteValue = rdr.ReadByte()
            ' CLng widens the group before the shift so offsets up to 63 fit. The tenth byte of -1
            ' is &H01 and sets bit 63.
            result = result Or (CLng(byteValue And &H7F) << offset)
            offset += 7
        Loop While (byteValue And &H80) <> 0

        Return result
    End Function
End Class
