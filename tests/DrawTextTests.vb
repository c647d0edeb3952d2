Imports System.Drawing

''' <summary>
''' Renders text through DrawTextAdvanced.DrawTextArc onto an in-memory bitmap and checks the result
''' by counting dark pixels, so no reference images are needed. The theory covers the arc layout in
''' both directions plus the circle and rotate layouts; the second test checks where a full circle
''' is placed.
''' </summary>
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
                    ' Black text on white gives red 0 for ink and 255 for background, with
                    ' antialiased edges in between, so below 128 counts as drawn.
                    If bitmap.GetPixel(x, y).R < 128 Then inked += 1
                Next
            Next
            ' More than 100 dark pixels shows that the text landed inside the bitmap rather than
            ' off its edges.
            Assert.True(inked > 100, orientation.ToString() & " drew " & inked & " dark pixels")
        End Using
    End Sub

    <Fact>
    Public Sub CircleIsCentredOnTheRequestedPointInAWideClientArea()
        Using bitmap As New Bitmap(300, 200), g As Graphics = Graphics.FromImage(bitmap), font As New Font(FontFamily.GenericSansSerif, 12)
            g.Clear(Color.White)
            ' The client area is wider than it is tall, so a circle centred on 150,100 checks that
            ' the centre is not taken from one dimension for both.
            DrawTextAdvanced.DrawTextArc(g, "CoreClasses CoreClasses ", font, Color.Black, 150, 100, 300, 200, DrawTextAdvanced.Direction.Clockwise, DrawTextAdvanced.Orientation.Circle, 0)
            Dim sumX As Long = 0, inked As Long = 0
            For x As Integer = 0 To 299
                For y As Integer = 0 To 199
                    If bitmap.GetPixel(x, y).R < 128 Then sumX += x : inked += 1
                Next
            Next
            ' The mean x of the inked pixels approximates the ring's horizontal centre. Text
            ' placed around x = 150 gives about 150, and 15 pixels either side allows for uneven
            ' glyph widths.
            Assert.InRange(sumX / inked, 135.0, 165.0)
        End Using
    End Sub
End Class
