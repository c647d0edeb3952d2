Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Forms


Public Class DrawTextAdvanced

#Region " Vars "

    Private mValue As Double
    Private mText As String
    Private mOrientation As Orientation
    Private mDirection As Direction

#End Region

#Region " Methods "

    ''' <summary>
    ''' Draws text oriented as arc, line, circle(looped) uses 2d math.
    ''' </summary>
    ''' <param name="g">Uses Graphics by default. But also could be other Object(ex: Graphics picturebox1.Graphics;)</param>
    ''' <param name="text">Text to be drawn</param>
    ''' <param name="font">Font to be used</param>
    ''' <param name="color">Text color</param>
    ''' <param name="centerX">The center point on the x coord</param>
    ''' <param name="centerY">The center point on the y coord</param>
    ''' <param name="ClientWidth">If used in a level pass width of 'this' And on Icon/maximized </param>
    ''' <param name="clientHeight">The height</param>
    ''' <param name="direction">Direction Enum, clockwise,anticlockwise</param>
    ''' <param name="orientation">Orientation Enum, arc,circle,rotate.Circle for circular text.Arc dont go full circle.Rotate is just a rotaded text</param>
    ''' <param name="rotationAngle">Starting angle, rotates the text while on same radius and direction</param>
    ''' <param name="flipTextVertical">Set until you find some usability</param>
    ''' <param name="autoShrinkTextDegrees">Not used</param>
    ''' <param name="letterSpacing">Use values above 1, depends on font size.Not essential</param>
    ''' <remarks>
    ''' Called with default settings : 
    '''  aComponent.DrawTextArc(Me.CreateGraphics(), "Nuts OB Master 255 [ACTIVE] / CV: <" + String.Format("{0:0.00}", aComponent.MyValue) + ">", New Font("Palatino Linotype", 22, FontStyle.Bold), Color.Yellow, PictureBox2.Width * 0.5, PictureBox2.Height * 0.5, Me.ClientSize.Width, Me.ClientSize.Height, DrawTextAdvanced.Direction.Clockwise, DrawTextAdvanced.Orientation.Arc, 90)
    ''' </remarks>
    Public Shared Sub DrawTextArc(ByVal g As System.Drawing.Graphics, ByVal text As String, ByVal font As System.Drawing.Font, ByVal color As System.Drawing.Color, _
                                  ByVal centerX As Long, ByVal centerY As Long, _
                                  ByVal ClientWidth As Double, ByVal clientHeight As Double, _
                                  ByVal direction As Direction, ByVal orientation As Orientation, ByVal rotationAngle As Double, Optional ByVal flipTextVertical As Boolean = 0, Optional ByVal autoShrinkTextDegrees As Double = 0.0, Optional ByVal letterSpacing As Double = 1.1)
        ' dX and dY move the circle, whose radius is half the smaller client dimension, so that its
        ' center lands on the requested point. Example: centerX 200 with a 500x300 client area
        ' gives 50. The Double result is rounded when stored in a Long.
        Dim dX As Long
        dX = centerX - (Math.Min(ClientWidth, clientHeight) / 2)
        Dim dY As Long
        dY = centerY - (Math.Min(ClientWidth, clientHeight) / 2)

        Dim flipValue As Integer
        flipValue = 0
        ' Flipping reverses the string and turns each glyph a further 180 degrees. Only the Arc
        ' branches use flipValue, so Circle and Rotate ignore the flip.
        If flipTextVertical = True Then
            flipValue = 180
            text = Reverse(text)
        End If


        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.Trimming = StringTrimming.None

        Dim brush As Brush = New SolidBrush(color)
        ' Both whole-string measurements below are taken with SingleBitPerPixel. Later draws may
        ' switch g to AntiAlias and leave it set that way.
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
        Dim sizeWidth As Single = g.MeasureString(text, font).Width
        Dim sizeHeight As Single = g.MeasureString(text, font).Height
        Dim pdy As Single 'program defined radius
        pdy = 0


        ' The radius is half the smaller client dimension. Example: 800x600 gives 300.
        If (ClientWidth < clientHeight) Then
            pdy = ClientWidth * (1 / 2)
        Else
            pdy = clientHeight * (1 / 2)
        End If

        Select Case orientation

            Case Orientation.Arc
                rotationAngle -= 0
                Dim anglPerChar As Single
                ' Radians per character are the spaced text width divided by the radius, shared
                ' across the characters. Example: width 300, radius 300, spacing 1.1 and 10 chars
                ' give 0.11. With empty text the loops below do not run.
                anglPerChar = letterSpacing * sizeWidth / pdy / text.Length

                If (direction = Direction.Clockwise) Then
                    Dim ii As Integer
                    ii = 0
                    ' Starting at minus half the length centers the text on rotationAngle.
                    ' Example: 10 chars use steps -5 to 4.
                    ii = (0 - text.Length) \ 2
                    Dim i As Integer
                    For i = 0 To text.Length - 1
                        ' Each point lies on a circle of radius pdy centered at (pdy + dX, pdy +
                        ' dY). The sign on Sin decides the direction of travel.
                        g.TranslateTransform(CSng(pdy * ((1.0 - Math.Cos(anglPerChar * ii + rotationAngle / 180 * Math.PI)))) + dX, CSng(pdy * (1.0 - Math.Sin(anglPerChar * ii + rotationAngle / 180 * Math.PI))) + dY)
                        ' This converts the character's angle to degrees and subtracts 90 so the
                        ' glyph stands along the tangent.
                        g.RotateTransform(-90 + CSng(rotationAngle) + (180 * anglPerChar * ii) / CSng(Math.PI) - flipValue)
                        Dim sSize As SizeF
                        sSize = g.MeasureString(text.Chars(i), font)
                        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                        ' Offsetting by half the glyph size centers it on the arc point. The other
                        ' branches draw at 0,0, which puts the glyph's top-left corner on the
                        ' point.
                        g.DrawString(text.Chars(i), font, brush, -sSize.Width / 2, -sSize.Height / 2)
                        ' TranslateTransform and RotateTransform add to the current matrix, so the
                        ' reset is required between glyphs. It also discards any transform the
                        ' caller had set on g.
                        g.ResetTransform()
                        ii += 1
                    Next
                Else
                    Dim i As Integer
                    For i = 0 To text.Length - 1

                        g.TranslateTransform(CSng(pdy * ((1.0 - Math.Cos(anglPerChar * i + rotationAngle / 180 * Math.PI)))) + dX, CSng(pdy * (1.0 + Math.Sin(anglPerChar * i + rotationAngle / 180 * Math.PI))) + dY)
                        g.RotateTransform(-90 - CSng(rotationAngle) - (180 * anglPerChar * i) / CSng(Math.PI) - flipValue)
                        g.DrawString(text.Chars(i).ToString(), font, brush, 0, 0)
                        g.ResetTransform()
                    Next
                End If

            Case Orientation.Circle
                If (direction = Direction.Clockwise) Then
                    Dim i As Integer
                    For i = 0 To text.Length - 1
                        g.TranslateTransform(CSng(pdy * ((1.0 - Math.Cos((2 * Math.PI / text.Length * i) + rotationAngle / 180 * Math.PI)))) + dX, CSng(pdy * (1.0 - Math.Sin((2 * Math.PI / text.Length * i) + rotationAngle / 180 * Math.PI))) + dY)
                        ' The rotation step is 360/length degrees, the same step as the position
                        ' above. Example: 8 chars rotate 45 degrees per step.
                        g.RotateTransform(-90 + CSng(rotationAngle) + ((360 / text.Length) * i))
                        g.DrawString(text.Chars(i).ToString(), font, brush, 0, 0)
                        g.ResetTransform()
                    Next
                Else
                    Dim i As Integer
                    For i = 0 To text.Length - 1
                        g.TranslateTransform(CSng(pdy * ((1.0 - Math.Cos((2 * Math.PI / text.Length * i) + rotationAngle / 180 * Math.PI)))) + dX, CSng(pdy * (1.0 + Math.Sin((2 * Math.PI / text.Length * i) + rotationAngle / 180 * Math.PI))) + dY)
                        g.RotateTransform(-90 - CSng(rotationAngle) - ((360 / text.Length) * i))
                        g.DrawString(text.Chars(i).ToString(), font, brush, 0, 0)
                        g.ResetTransform()
                    Next
                End If
            ' Rotate centers the text in the client area. It ignores centerX, centerY and
            ' direction.
            Case Orientation.Rotate
                Dim rad As Double = rotationAngle / 180 * Math.PI
                ' This moves the origin so the center of the rotated text box lands on the client
                ' center.
                g.TranslateTransform((ClientWidth + CSng(sizeHeight * Math.Sin(rad)) - CSng(sizeWidth * Math.Cos(rad))) / 2, (clientHeight - CSng(sizeHeight * Math.Cos(rad)) - CSng(sizeWidth * Math.Sin(rad))) / 2)
                g.RotateTransform(rotationAngle)
                g.DrawString(text, font, brush, 0, 0)
                g.ResetTransform()
        End Select
        sf.Dispose()
        brush.Dispose()
    End Sub
    ''' <summary>
    ''' Reversal works per Char, so surrogate pairs and combining marks end up in reversed order.
    ''' </summary>
    Public Shared Function Reverse(ByVal value As String) As String
        Dim charArray As Char() = value.ToCharArray()
        Array.Reverse(charArray)
        Return New String(charArray)
    End Function
    Private Shared Function findMaxAngle(ByVal g As Graphics, ByVal text As String, ByRef font As Font, ByVal radius As Double) As Double
        ' The width comes from TextRenderer, which does not use g. This hint is only a change left
        ' behind on g.
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
        Dim tSize As SizeF = TextRenderer.MeasureText(text, font)
        If (text = l._VBStrings._19) Then
            text = String.Empty
        End If

        Dim aTempPoint As New Point(0, 0)

        Return (clsJoystickSlim.findAngle(aTempPoint, radius, tSize.Width))
    End Function

#End Region

#Region " Types "

    ''' <summary>
    ''' Any value other than Clockwise takes the anticlockwise branches.
    ''' </summary>
    Public Enum Direction
        Clockwise = 0
        AntiClockwise = 1
    End Enum

    ''' <summary>
    ''' Values not listed here match no Case, so nothing is drawn.
    ''' </summary>
    Public Enum Orientation
        Circle = 0
        Arc = 1
        Rotate = 2
    End Enum

#End Region

End Class
