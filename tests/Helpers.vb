' Every test shares the library's module state (Global, the translation matrix, the tips, the
' virtual controllers), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
    Friend Function TempFile(ByVal name As String) As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "CoreClasses.Tests")
        IO.Directory.CreateDirectory(folder)
        Return IO.Path.Combine(folder, name)
    End Function

    ''' <summary>
    ''' Creates Activation for a sample product as a program does, pointing ServerList at servers.
    ''' </summary>
    Friend Function NewActivation(ByVal ParamArray servers As ConnectionInfo()) As Activation
        [Global].KeyFile = Nothing
        Dim check As New Activation("Sample Product", 1001, 1002, "http://localhost/buy", Nothing)
        check.ServerList = New List(Of ConnectionInfo)(servers)
        Return check
    End Function

    Friend Function FreeLoopbackPort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Answers the message boxes the library shows with answer, as a person would. The function
    ''' returned stops answering and tells how many boxes were answered.
    ''' </summary>
    Friend Function AnswerMessages(ByVal answer As DialogResult) As Func(Of Integer)
        Dim answered As Integer = 0
        Dim poller As New Timer With {.Interval = 100}
        AddHandler poller.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                                        box.DialogResult = answer
                                        answered += 1
                                    Next
                                End Sub
        poller.Start()
        Return Function()
                   poller.Dispose()
                   Return answered
               End Function
    End Function
End Module
