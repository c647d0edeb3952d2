''' <summary>
''' Checks that clsTips loads a tips file into its shared tips list, one entry per line, and refuses
''' an empty or missing name.
''' </summary>
Public Class TipsTests
    <Fact>
    Public Sub LoadedTipsFileGivesOneOfItsLines()
        Dim path As String = TempFile("tips.txt")
        IO.File.WriteAllLines(path, {"Save often", "Press F1 for help", "Tips change each time"})
        ' tips is shared between tests, so it is cleared first to make the count exactly 3.
        clsTips.tips.Clear()
        Assert.True(clsTips.loadTipsFile(path))
        Assert.Equal(3, clsTips.tips.Count)
        Assert.Contains(clsTips.GetNextTip(), {"Save often", "Press F1 for help", "Tips change each time"})
    End Sub

    <Fact>
    Public Sub EmptyOrMissingNameGivesFalse()
        Assert.False(clsTips.loadTipsFile(String.Empty))
        Assert.False(clsTips.loadTipsFile(TempFile("no-such-tips.txt")))
    End Sub
End Class
