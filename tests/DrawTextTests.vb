Imports System.Drawing

Public Class DrawTextTests
    <Theory>
    <InlineData(DrawTextAdvanced.Orientation.Arc, DrawTextAdvanced.Direction.Clockwise)>
    <InlineData(DrawTextAdvanced.Orientation.Arc, DrawTextAdvanced.Direction.AntiClockwise)>
    <InlineData(DrawTextAdvanced.Orientation.Circle, DrawTextAdvanced.Direction.Clockwise)>
    <InlineData(DrawTextAdvanced.Orientation.Rotate, DrawTextAdvanced.Direction.Clockwise)>
    Public Sub DrawTextArcDrawsTextPixels(ByVal orientation As DrawTextAdvanced.Orientation, ByVal direction As DrawTextAdvanced.Direction)
        Using bitmap As New Bitmap(200, 200), g As Graphics = Graphics.FromImage(bitmap), font As New Font(FontFamily.GenericSansSerif, 16)
            g.Clear(Color.White)
            DrawTextAdvanced.DrawTextArc(g, "CoreClasses", font, Color.Black, 100, 100, 200, 200, direction, orientation, 45)
            Dim inked As Integer = 0
            For x As Integer = 0 To 199
                For y As Integer = 0 To 199
                    If bitmap.GetPixel(x, y).R < 128 Then inked += 1
                Next
            Next
            Assert.True(inked > 100, orientation.ToString() & " drew " & inked & " dark pixels")
        End Using
    End Sub
End Class
