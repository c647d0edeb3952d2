Imports System.Reflection

''' <summary>
''' Drives the licensing dialogs as a user would. Each test resets the shared state through
''' NewActivation, opens RegBox or TrialBox, sets controls or raises key and click events, then
''' checks form text and Global state. Message boxes and modal dialogs are answered by WinForms
''' timers, so the tests rely on the message loop pumping while a box is up. RegBox is used by name
''' rather than created, so it is shared between tests, and each test that shows it closes it in
''' Finally to leave the next test a fresh form.
''' </summary>
Public Class DialogTests
    <Fact>
    Public Sub TrialBoxTellsTheDaysLeft()
        NewActivation()
        ' The trial started ten days ago, so the label must show TrialLength minus ten: with a
        ' 30-day trial that text would be " 20 days".
        [Global].KeyFile = New KeyFileType With {.istrial = True, .trialStartdate = Today.AddDays(-10)}
        Using box As New TrialBox
            Assert.Contains(" " & (KeyFileType.TrialLength - 10) & " days", box.lblDaysLeft.Text)
            Assert.EndsWith(" of Sample Product.", box.lblDaysLeft.Text)
            Assert.Equal("Sample Product", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlShiftAOpensIsDialupWithTheTypedSerial()
        NewActivation()
        RegBox.Show()
        Try
            RegBox.Option2.Checked = True
            RegBox.txtSerial.Text = "SERIAL-1234"
            ' OnKeyDown is protected, so reflection delivers Ctrl+Shift+A as if typed into RegBox.
            ' The handler is expected to copy txtSerial into KeyFile.Serial and open frmIsDialup.
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(RegBox, New Object() {New KeyEventArgs(Keys.A Or Keys.Shift Or Keys.Control)})
            ' Single fails if the shortcut opened no dialog or more than one.
            Dim dialup As frmIsDialup = Application.OpenForms.OfType(Of frmIsDialup)().Single()
            Assert.Equal("SERIAL-1234", dialup.txtSerial.Text)
            Assert.Equal("Sample Product", dialup.Text)
            Assert.Contains(" activate Sample Product ", dialup.lblInfo.Text)
            Assert.Equal([Global].ActivationInfo.UID, dialup.txtUID.Text)
            Assert.Equal("SERIAL-1234", [Global].KeyFile.Serial)
            dialup.btnClose.PerformClick()
            Assert.Empty(Application.OpenForms.OfType(Of frmIsDialup)())
        Finally
            RegBox.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WithNoKeyFileActivatedClosesTheSplashAndShowsTheDialog()
        Dim splash As New Form
        ' This overload takes a trailing form as the splash screen, which Activated must dispose
        ' before it shows RegBox.
        Dim check As New Activation("Sample Product", 1001, 1002, "http://localhost/buy", Nothing, splash)
        ' A key file path that does not exist forces the branch where no key is found.
        check.KeyFileLocation = TempFile("no-such.key")
        Dim dialogShown As Boolean = False
        ' Activated shows RegBox modally and blocks. A timer ticking inside that modal loop
        ' records whether the dialog was visible and then cancels it; without the timer the test
        ' would never return.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    closer.Stop()
                                    dialogShown = RegBox.Visible
                                    RegBox.DialogResult = Windows.Forms.DialogResult.Cancel
                                End Sub
        closer.Start()
        Assert.False(check.Activated())
        Assert.True(dialogShown)
        Assert.True(splash.IsDisposed)
    End Sub

    <Fact>
    Public Sub AnEmptyNameIsRefusedWithAMessage()
        NewActivation()
        RegBox.Show()
        Try
            ' This first click runs before any answerer exists, so it must not raise a message
            ' box, which would block the test. Afterwards only the email is filled, so the name is
            ' still empty.
            RegBox.OKButton.PerformClick()
            RegBox.txtemail.Text = "ann@example.com"
            Dim answered As Func(Of Integer) = AnswerMessages(Windows.Forms.DialogResult.OK)
            RegBox.OKButton.PerformClick()
            ' One box, the empty-name message, was answered, and the wizard stayed on step 2.
            Assert.Equal(1, answered())
            Assert.Equal(2, CInt(RegBox.currentStep))
        Finally
            RegBox.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingBeforeActivationAsksForConfirmation()
        NewActivation()
        RegBox.Show()
        ' With RestrictClose set, closing asks for confirmation. Cancel keeps the form open; OK
        ' lets it close and be disposed.
        RegBox.RestrictClose = True
        Dim answered As Func(Of Integer) = AnswerMessages(Windows.Forms.DialogResult.Cancel)
        RegBox.Close()
        Assert.Equal(1, answered())
        Assert.False(RegBox.IsDisposed)
        ' A new answerer is needed because calling the previous function disposed its timer.
        answered = AnswerMessages(Windows.Forms.DialogResult.OK)
        RegBox.Close()
        Assert.Equal(1, answered())
        Assert.True(RegBox.IsDisposed)
    End Sub
End Class
