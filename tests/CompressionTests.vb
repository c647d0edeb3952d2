''' <summary>
''' Checks that compress and decompress round-trip data and that decompress rejects bytes that are
''' not gzip.
''' </summary>
Public Class CompressionTests
    <Fact>
    Public Sub GzipRoundTripGivesTheDataBack()
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(New String("z"c, 10000) & "end")
        Dim packed As Byte() = Compression.compress(data)
        Assert.True(packed.Length < data.Length)
        ' 0x1F is the first byte of every gzip header.
        Assert.Equal(&H1F, CInt(packed(0)))
        Assert.Equal(data, Compression.decompress(packed))
    End Sub

    <Fact>
    Public Sub DataThatIsNotGzipThrows()
        Assert.ThrowsAny(Of Exception)(Function() Compression.decompress(System.Text.Encoding.UTF8.GetBytes("plain text, not gzip")))
    End Sub
End Class
