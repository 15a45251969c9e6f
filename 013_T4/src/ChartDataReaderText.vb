' Reads chart data as text. The constructors forward a stream, string or zip source unchanged to
' ChartDataReader. When no cutoff is given, Date.MaxValue is passed as the most recent allowed
' time. ReadToEnd returns, as one string, all text that TextReader has not yet consumed, and marks
' the reader as finished.
Imports C1.C1Zip

Public Class ChartDataReaderText
    Inherits ChartDataReader

    Protected Friend Sub New(ByVal poStream As System.IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub

    Protected Friend Sub New(ByVal poStream As System.IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    Protected Friend Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub

    Protected Friend Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    Protected Friend Sub New(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
        MyBase.New(poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub

    Protected Friend Sub New(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
        MyBase.New(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub

    Public Function ReadToEnd() As String
        ' mbEof is set before the read, so it is already True if the read throws. Once this
        ' returns, the shared reader is exhausted, and a later call gets an empty string back.
        mbEof = True
        Return TextReader.ReadToEnd()
    End Function

End Class
