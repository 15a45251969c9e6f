' Adds to the plain-socket FIX connection the same byte-level field parsers the SSL variant has,
' working on raw buffers where SOH (byte 1) ends each field and "=" (byte 61) ends each tag.
' ParseTagFromArray locates a field's tag and closing SOH, and the value parsers take a field's
' start and that SOH index.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Imports T4.Connections.ConnectionSvrConfiguration
Imports T4.Messages.FIXUtil

Namespace T4.Connections

   Public Class FIXSocketConnection2
      Inherits FIXSocketConnection

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, pbUseReceiveQueue)
      End Sub

#End Region

#Region " Private "

      '''''''''''''''''''''''''''''''''''''''
      ' Private Array Functions
      '''''''''''''''''''''''''''''''''''''''
      Private Function SliceArray(ByVal arrData() As Byte, ByVal iStart As Integer, ByVal iEnd As Integer) As Byte()
         ' The end index is inclusive, so the result has iEnd - iStart + 1 bytes; iStart 0 and
         ' iEnd 0 yield one byte.
         Dim arrResult(iEnd - iStart) As Byte
         Array.Copy(arrData, iStart, arrResult, 0, (iEnd - iStart) + 1)
         Return arrResult
      End Function

      ''' <summary>
      ''' Finds the "=" and then folds each byte before iEnd in as byte minus 48; "9=125" with SOH
      ''' at iEnd gives 125.
      ''' </summary>
      Private Function ParseIntegerMessageValue(ByVal arrData() As Byte, ByRef iStart As Integer, ByRef iEnd As Integer) As Integer
         ' Skup to start
         Dim iCurIndex As Integer = iStart
         While arrData(iCurIndex) <> 61 '=
            iCurIndex = iCurIndex + 1
         End While
         iCurIndex = iCurIndex + 1
         ' parse int
         Dim iValue As Integer = 0
         While iCurIndex < iEnd
            iValue = (iValue * 10) + arrData(iCurIndex) - 48
            iCurIndex = iCurIndex + 1
         End While
         Return iValue
      End Function

      ''' <summary>
      ''' Returns the ASCII text between the "=" and iEnd, so iEnd must point at the closing SOH,
      ''' not past it.
      ''' </summary>
      Private Function ParseStringMessageValue(ByVal arrData() As Byte, ByRef iStart As Integer, ByRef iEnd As Integer) As String
         ' Skup to start
         Dim iCurIndex As Integer = iStart
         While arrData(iCurIndex) <> 61 '=
            iCurIndex = iCurIndex + 1
         End While
         iCurIndex = iCurIndex + 1
         Return System.Text.Encoding.ASCII.GetString(arrData, iCurIndex, (iEnd - iCurIndex))
      End Function
      ''' <summary>
      ''' Returns the tag number and sets iEnd to the field's SOH; "10=043" then SOH from index 0
      ''' gives 10 with iEnd 6. It returns -1 when "=" is found but no SOH follows.
      ''' </summary>
      Private Function ParseTagFromArray(ByVal arrBuff() As Byte, ByVal iStart As Integer, ByRef iEnd As Integer) As Integer
         Dim iCurIndex As Integer = iStart
         iEnd = iStart
         Dim intTag As Integer = 0
         While (iCurIndex <= arrBuff.Length - 1)
            Dim bytCurrentByte As Byte = arrBuff(iCurIndex)
            If bytCurrentByte >= 48 AndAlso bytCurrentByte <= 57 Then
               intTag = (intTag * 10) + (bytCurrentByte - 48)
               iCurIndex += 1
            ElseIf bytCurrentByte = 61 Then ' =
               While iCurIndex <= arrBuff.Length - 1
                  If arrBuff(iCurIndex) = 1 Then
                     iEnd = iCurIndex
                     Exit While
                  End If
                  iCurIndex += 1
               End While
               If iEnd = iCurIndex Then
                  Return intTag
               Else
                  ' Error -Invalid FIX Data Format
                  Return -1
               End If
            Else
               ' Any other byte skips the whole field: 58 is returned, and iEnd points at the
               ' field's SOH, or at the last byte when none remains.
               intTag = 58 'Skip to end of message
               While iCurIndex <= arrBuff.Length - 1
                  If arrBuff(iCurIndex) = 1 Then
                     iCurIndex += 1
                     Exit While
                  End If
                  iCurIndex += 1
               End While
               iEnd = iCurIndex - 1
               Return intTag
            End If
         End While
         ' Also -1 when iStart is beyond the buffer or the digits run to its end.
         Return -1
      End Function
#End Region

   End Class

End Namespace
