' Adds helpers to the SSL FIX connection that read tag=value fields straight from a raw byte
' buffer, where byte 1 (SOH) ends each field and byte 61 ("=") ends each tag. ParseTagFromArray
' finds a field's tag and the index of its closing SOH, and the integer and string value parsers
' take that index as their end bound.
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

   Public Class FIXSSLConnection2
      Inherits FIXSSLConnection

#Region " Member Variables "
      Private msConnectionFixBeginString As String
#End Region

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, pbUseReceiveQueue)
      End Sub

      Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As X509Certificate, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poSocket, poConfig, poCertificate, pbUseReceiveQueue)
      End Sub

#End Region

#Region " Properties "
      ''' <summary>
      ''' Exposes msConnectionFixBeginString read-only; callers cannot set it through this property.
      ''' </summary>
      Public ReadOnly Property ConnectionFixMessageVersion() As String
         Get
            Return msConnectionFixBeginString
         End Get
      End Property
#End Region


#Region " Private "

      '''''''''''''''''''''''''''''''''''''''
      ' Private Array Functions
      '''''''''''''''''''''''''''''''''''''''
      Private Function SliceArray(ByVal arrData() As Byte, ByVal iStart As Integer, ByVal iEnd As Integer) As Byte()
         ' Copies an inclusive range, because a VB array bound is an upper index; iStart 3 and
         ' iEnd 5 give a 3-byte result holding indices 3 to 5.
         Dim arrResult(iEnd - iStart) As Byte
         Array.Copy(arrData, iStart, arrResult, 0, (iEnd - iStart) + 1)
         Return arrResult
      End Function

      ''' <summary>
      ''' Skips to the first "=" at or after iStart, then folds each byte before iEnd into a decimal
      ''' value as byte minus 48, so "34=12" with SOH at iEnd gives 12. The ByRef indexes are left
      ''' unchanged.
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
      ''' Uses the same scan to "=", then decodes the bytes before iEnd as ASCII; with iEnd at the
      ''' closing SOH, "49=ABC" yields "ABC".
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
      ''' Accumulates tag digits from iStart, and on "=" scans on to the next SOH; "35=D" then SOH
      ''' from index 0 returns 35 with iEnd 4.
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
               ' iEnd equals iCurIndex only when an SOH was found; otherwise iEnd still holds
               ' iStart while iCurIndex has run to the buffer's end.
               If iEnd = iCurIndex Then
                  Return intTag
               Else
                  ' Error -Invalid FIX Data Format
                  Return -1
               End If
            Else
               ' A byte that is neither a digit nor "=" skips the whole field: iEnd is set to its
               ' SOH, or to the last index if none remains, and 58 is returned.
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
         ' Reached when iStart is past the buffer or the buffer ends inside the tag digits.
         Return -1
      End Function
#End Region

   End Class

End Namespace
