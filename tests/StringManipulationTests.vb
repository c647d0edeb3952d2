''' <summary>
''' Checks the module's string and file helpers: trimming, matching at a position, Latin-1 and RTF
''' file round trips, searching an array, and converting bytes.
''' </summary>
Public Class StringManipulationTests
    <Fact>
    Public Sub TrimAMStripsBlanksAndLineBreaksAtBothEnds()
        Dim text As String = " " & vbTab & vbCrLf & "keep  inner" & vbLf & " "
        Assert.Equal("keep  inner", TrimAM(text))
        ' TrimAM takes its argument ByRef, so it trims the variable in place as well as returning
        ' the result.
        Assert.Equal("keep  inner", text)
    End Sub

    <Fact>
    Public Sub ContainsLeftMatchComparesAtTheOneBasedPosition()
        ' Positions are one-based: "world" begins at character 7 of "Hello world", and 6 is the
        ' space before it.
        Assert.True(containsLeftMatch("Hello world", 7, "world"))
        Assert.False(containsLeftMatch("Hello world", 6, "world"))
    End Sub

    <Fact>
    Public Sub SaveTextToFileWritesLatin1AndRtfReadsBackAsText()
        Dim path As String = TempFile("saved.txt")
        Assert.True(SaveTextToFile("café", path))
        ' Latin-1 stores é as the single byte 233 and writes no byte order mark.
        Assert.Equal(New Byte() {99, 97, 102, 233}, IO.File.ReadAllBytes(path))
        path = TempFile("saved.rtf")
        Assert.True(SaveTextToFile("{\rtf1\ansi caf\'e9 \b bold\b0  end}", path))
        ' \'e9 is the RTF escape for é, and the bold control words are dropped, leaving plain
        ' text.
        Assert.Equal("café bold end", readRtfToString(path).Trim())
    End Sub

    <Fact>
    Public Sub UnreadableRtfGivesTheWarningText()
        Assert.StartsWith("There was an error", readRtfToString(TempFile("missing.rtf")))
        ' A folder that does not exist makes the save return False rather than throw.
        Assert.False(SaveTextToFile("x", TempFile("no-such-folder/x.txt")))
    End Sub

    <Fact>
    Public Sub FindStringIn2DstringGivesTheLastMatchOrMinusOne()
        Dim words As String() = {"alpha", "Beta", "beta"}
        ' With False the match is exact, so only index 2 matches. With True case is ignored, so
        ' indexes 1 and 2 match and the later one is returned. No match gives -1.
        Assert.Equal(2L, findStringIn2Dstring(words, "beta", False))
        Assert.Equal(2L, findStringIn2Dstring(words, "BETA", True))
        Assert.Equal(-1L, findStringIn2Dstring(words, "gamma", True))
    End Sub

    <Fact>
    Public Sub ByteHelpersGiveFourBytesAndAsciiText()
        Dim bytes As Byte() = Nothing
        integerToByteArray(258, bytes)
        Assert.Equal(bytes, integerToByteArraySlower(258))
        ' 258 is 0x0102, stored little-endian as 2, 1, 0, 0, and both helpers must agree on that.
        Assert.Equal(New Byte() {2, 1, 0, 0}, bytes)
        Assert.Equal("OK 42", byteArrayToString(New Byte() {79, 75, 32, 52, 50}))
    End Sub
End Class
