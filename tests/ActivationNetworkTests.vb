Public Class ActivationNetworkTests
    <Fact>
    Public Sub TrialRequestFromTheDialogGetsTheStandInsRefusal()
        ' Port 0 makes the system choose a free port, which is read back from LocalEndpoint.
        Dim server As Net.Sockets.TcpListener = ActivationServer.Start(0)
        Try
            Dim port As Integer = CType(server.LocalEndpoint, Net.IPEndPoint).Port
            NewActivation(New ConnectionInfo("127.0.0.1", port))
            RegBox.Show()
            Assert.True(RegBox.Option1.Checked)
            Assert.Equal("Trial", RegBox.Option1.Text)
            RegBox.OKButton.PerformClick()
            RegBox.txtFirstName.Text = "Ann"
            RegBox.txtLastName.Text = "Lee"
            RegBox.txtemail.Text = "ann@example.com"
            RegBox.OKButton.PerformClick()

            Assert.True(RegBox.txterror.Visible)
            Assert.False(RegBox.Option1.Enabled)
            Assert.True(RegBox.Option2.Checked)
            Assert.True(RegBox.txtSerial.Visible)

            Assert.Equal(Activation.serverResponse.InvalidSerial, Activation.checkActivationWithServer("request"))
        Finally
            RegBox.RestrictClose = False
            RegBox.Close()
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WithNoServerConnectGivesNothingAndTheCheckServerNotFound()
        NewActivation(New ConnectionInfo("127.0.0.1", FreeLoopbackPort()))
        ' Connect waits up to its 3000 ms connect timeout for the one listed server before
        ' returning Nothing.
        Assert.Null(ActivationController.Connect())
        Assert.Equal(Activation.serverResponse.ServerNotFound, Activation.checkActivationWithServer("request"))
    End Sub
End Class
