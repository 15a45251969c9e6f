' Reads chart data in binary form. Each constructor passes its stream, byte array or zip source
' unchanged to ChartDataReader. The overloads without a cutoff pass Date.MaxValue, the largest
' Date, as the most recent allowed time. ReadToEnd is the only member with its own logic: it
' drains whatever bytes BinReader has left and marks the reader as finished.
Imports System.IO
Imports C1.C1Zip

Public Class ChartDataReaderBin
    Inherits ChartDataReader

    Protected Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub

    Protected Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    Protected Friend Sub New(ByVal psData As Byte(), ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub

    Protected Friend Sub New(ByVal psData As Byte(), ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    Protected Friend Sub New(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
        MyBase.New(poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub

    Protected Friend Sub New(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
        MyBase.New(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub

    Public Function ReadToEnd() As Byte()
        mbEof = True
        ' The unread byte count is Length minus Position, so the underlying stream must support
        ' both. CInt throws OverflowException if more than Int32.MaxValue bytes remain. A stream
        ' already at its end yields an empty array.
        Return BinReader.ReadBytes(CInt(BinReader.BaseStream.Length - BinReader.BaseStream.Position))
    End Function

End Class
