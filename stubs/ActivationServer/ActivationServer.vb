' STAND-IN for the licence server, which can't be had here. It listens on 127.0.0.1 at the port
' given on its command line (0 picks a free one), reads each request through SecureChannel and
' always refuses: it answers with the reply that Activation.ProcessReturn reads as an invalid
' serial.
Imports System.Net
Imports System.Net.Sockets
Imports CoreClasses

Public Module ActivationServer
    Public Sub Main(ByVal args As String())
        If args.Length <> 1 Then
            Console.WriteLine("usage: ActivationServer.exe PORT")
            Environment.Exit(2)
        End If
        Dim listener As TcpListener = Start(CInt(args(0)))
        Console.WriteLine("Activation stand-in listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "; it refuses every request.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening and serves each connection on its own thread until the listener is stopped.
    ''' </summary>
    Public Function Start(ByVal port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Threading.Thread(Sub() acceptLoop(listener))
        acceptor.IsBackground = True
        acceptor.Start()
        Return listener
    End Function

    Private Sub acceptLoop(ByVal listener As TcpListener)
        Try
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Threading.ThreadPool.QueueUserWorkItem(Sub() refuse(client))
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub refuse(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                stream.ReadTimeout = 15000
                Dim request As String = Text.Encoding.UTF8.GetString(SecureChannel.ReadBytes(PublicKey, stream))
                SecureChannel.AttemptWriteTrialKeyRequest(PublicKey, StringTable.Lookup(-631909146), stream)
                Console.WriteLine("Refused: " & request)
            Catch ex As Exception
                ' A connection that closes without a whole request, as testServer's does, gets no reply.
            End Try
        End Using
    End Sub
End Module
