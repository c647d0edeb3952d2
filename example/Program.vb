' Checks the licence of a sample product against the activation server whose address and port
' are given on the command line, and prints the result.
Imports CoreClasses

Module Program
    <STAThread()>
    Sub Main(ByVal args As String())
        Dim check As New Activation("Sample Product", 1001, 1002, "http://localhost/buy", Nothing)
        check.ServerList = New List(Of ConnectionInfo) From {New ConnectionInfo(args(0), CInt(args(1)))}
        Console.WriteLine("Activated: " & check.Activated())
    End Sub
End Module
