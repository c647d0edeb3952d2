Imports System.Net.Sockets

''' <summary>
''' Reaches the activation servers in serverList.
''' </summary>
Public Class ActivationController
    Private Const ConnectTimeout As Integer = 3000
    Private Const ReplyTimeout As Integer = 15000
    Private Shared connection As NetworkStream

    ''' <summary>
    ''' Tries each server in order and returns the stream of the first that answers, or Nothing
    ''' when none does. The stream is kept for WriteString.
    ''' </summary>
    Public Shared Function Connect() As NetworkStream
        connection = Nothing
        For Each server As ConnectionInfo In serverList
            Dim client As New TcpClient()
            Try
                If client.ConnectAsync(server.serverAddress, server.port).Wait(ConnectTimeout) Then
                    connection = client.GetStream()
                    connection.ReadTimeout = ReplyTimeout
                    Return connection
                End If
            Catch ex As Exception
                ErrLog("ActivationController->Connect " & ex.Message, "Low")
            End Try
            client.Close()
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes text through SecureChannel to the stream that Connect last opened.
    ''' </summary>
    Public Shared Sub WriteString(ByVal text As String)
        SecureChannel.AttemptWriteTrialKeyRequest(PublicKey, text, connection)
    End Sub
End Class
