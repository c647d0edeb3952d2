''' <summary>
''' A form whose only state of its own is a firstTime flag that starts False.
''' </summary>
Public Class Form1
    Dim firstTime As Boolean = False
End Class
