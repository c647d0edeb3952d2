Public Class clsGraphicsPlaz
    ''' <summary>
    ''' The straight-line distance from (x1, y1) to (x2, y2).
    ''' </summary>
    Public Shared Function distanceBetweenPoints(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
    End Function
End Class
