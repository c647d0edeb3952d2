Imports System.Net

''' <summary>
''' Runs Update.getUpdateInfo and Update.DownloadFile against a local HttpListener, then against a
''' port where nothing listens. The server task answers exactly three requests in order: the version
''' file first, then the same installer body for each of the two downloads.
''' </summary>
Public Class UpdateTests
    <Fact>
    Public Sub GetUpdateInfoAndDownloadFileReadFromTheServer()
        ' The probe only finds a free port; nothing listens on it until the listener starts.
        Dim port As Integer = FreeLoopbackPort()
        Using listener As New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Dim serving As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    ' The version file is key=value lines, which getUpdateInfo parses into
                    ' version, forced and updateURL.
                    For Each body As String In {"version=42" & vbCrLf & "forced=True" & vbCrLf & "updateurl=http://localhost/get?file=setup.exe", "installer bytes", "installer bytes"}
                        Dim context As HttpListenerContext = listener.GetContext()
                        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(body)
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                        context.Response.Close()
                    Next
                End Sub)

            ' The first argument is 41, one below the version the server offers.
            Dim info As Update.UpdateInformation = Update.getUpdateInfo(41, "http://127.0.0.1:" & port & "/version.txt")
            Assert.Equal(42, info.version)
            Assert.True(info.forced)
            Assert.Equal("http://localhost/get?file=setup.exe", info.updateURL)

            ' The download and new folders need not exist beforehand.
            Dim dest As String = TempFile("download/new/setup.exe")
            Assert.True(Update.DownloadFile("http://127.0.0.1:" & port & "/setup.exe", dest))
            Assert.Equal("installer bytes", IO.File.ReadAllText(dest))
            ' A bare file name downloads into the current folder.
            Dim folder As String = Environment.CurrentDirectory
            Environment.CurrentDirectory = IO.Path.GetDirectoryName(dest)
            Try
                Assert.True(Update.DownloadFile("http://127.0.0.1:" & port & "/setup.exe", "bare.exe"))
                Assert.Equal("installer bytes", IO.File.ReadAllText("bare.exe"))
            Finally
                Environment.CurrentDirectory = folder
            End Try
            ' A finished task shows that the server handled all three requests; otherwise
            ' GetContext would still be waiting.
            Assert.True(serving.Wait(5000))
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressThatDoesNotAnswerGivesVersionMinusOne()
        Dim port As Integer = FreeLoopbackPort()
        ' Nothing listens on the probed port, so the request fails. getUpdateInfo then returns
        ' version -1 instead of throwing, and DownloadFile returns False.
        Assert.Equal(-1, Update.getUpdateInfo(1, "http://127.0.0.1:" & port & "/version.txt").version)
        Assert.False(Update.DownloadFile("http://127.0.0.1:" & port & "/setup.exe", TempFile("never.exe")))
    End Sub
End Class
