Imports System.Text
Imports T4
Imports Xunit

Public Class ZipUtilTests

    <Fact>
    Public Sub BytesCompressAndUncompressThroughZlib()
        Dim data As Byte() = Encoding.UTF8.GetBytes(New String("a"c, 4000) & "end")
        Dim packed As Byte() = ZipUtil.CompressBytes(data)
        Assert.True(packed.Length < data.Length)
        Assert.Equal(data, ZipUtil.UncompressBytes(packed))
    End Sub

    <Fact>
    Public Sub OutputLargerThanTheBufferIsRefused()
        Dim packed As Byte() = ZipUtil.CompressBytes(New Byte(19999) {}, 20000)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() ZipUtil.UncompressBytes(packed))
        Assert.Contains("BufError", ex.Message)
    End Sub

End Class
