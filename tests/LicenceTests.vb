Imports System.Security.Cryptography

''' <summary>
''' Covers the licence checks: trial expiry, clock rollback and hardware change on KeyFileType, the
''' AES helpers in OBVATO.Crypto, how server replies map to serverResponse, and the activation log.
''' Tests that read ActivationInfo or RegBox call NewActivation first to set up the shared Global
''' state.
''' </summary>
Public Class LicenceTests
    <Fact>
    Public Sub ExpiredAfterTheTrialLength()
        ' Expiry is strict: one day past TrialLength is expired, but exactly TrialLength days is
        ' not.
        Dim key As New KeyFileType With {.istrial = True, .trialStartdate = Today.AddDays(-KeyFileType.TrialLength - 1)}
        Assert.True(key.expired())
        key.trialStartdate = Today.AddDays(-KeyFileType.TrialLength)
        Assert.False(key.expired())
    End Sub

    <Fact>
    Public Sub TimeTravelerWhenAStoredDateIsAfterToday()
        ' A stored date later than today means the clock was set back. LastRunDate and
        ' trialStartdate are each checked on their own.
        Dim key As New KeyFileType With {.trialStartdate = Today.AddDays(-3), .LastRunDate = Today}
        Assert.False(key.isTimeTraveler())
        key.LastRunDate = Today.AddDays(1)
        Assert.True(key.isTimeTraveler())
        key.LastRunDate = Today
        key.trialStartdate = Today.AddDays(2)
        Assert.True(key.isTimeTraveler())
    End Sub

    <Fact>
    Public Sub HardwareChangedWhenNoStoredAddressIsThisMachines()
        NewActivation()
        ' ActivationInfo.mac holds this machine's addresses. One match anywhere in the stored list
        ' is enough, and a list with no matching address reports a change.
        Dim key As New KeyFileType With {.MACaddresses = {"000000000000", [Global].ActivationInfo.mac(0)}}
        Assert.False(key.hasHardwareChanged())
        key.MACaddresses = {"000000000000"}
        Assert.True(key.hasHardwareChanged())
    End Sub

    <Fact>
    Public Sub CryptoRoundTripsAndAWrongKeyThrows()
        ' The same passphrase derives the same bytes on each call: 32 bytes for the AES-256 key
        ' and 16 for the IV, which is AES's block size.
        Dim key As Byte() = OBVATO.Crypto.generateKeyAES("this machine", OBVATO.Crypto.KeyStrength.AES_256)
        Dim iv As Byte() = OBVATO.Crypto.generateKeyAES("this machine", OBVATO.Crypto.KeyStrength.IV)
        Assert.Equal(32, key.Length)
        Assert.Equal(16, iv.Length)
        Dim sealed As String = OBVATO.Crypto.EncryptString("serial^mac^code", key, iv)
        Assert.DoesNotContain("serial", sealed)
        Assert.Equal("serial^mac^code", OBVATO.Crypto.DecryptString(sealed, key, iv, Nothing))
        Dim otherKey As Byte() = OBVATO.Crypto.generateKeyAES("other machine", OBVATO.Crypto.KeyStrength.AES_256)
        ' The test expects a key from another passphrase to throw CryptographicException rather
        ' than return wrong text.
        Assert.Throws(Of CryptographicException)(Function() OBVATO.Crypto.DecryptString(sealed, otherKey, iv, Nothing))
    End Sub

    <Fact>
    Public Sub ValidKeyReplyIsValidKey()
        NewActivation()
        ' The reply ends with "1002", which repeats the third constructor argument that
        ' NewActivation passes to Activation.
        Dim reply As String = StringTable.Lookup(-631909411) & StringTable.Lookup(-631906787) & "1002"
        Assert.Equal(Activation.serverResponse.ValidKey, Activation.ProcessReturn(reply, Activation.getAction(reply), Nothing))
    End Sub

    <Fact>
    Public Sub InvalidSerialReplyShowsTheErrorAndDisablesTheTrial()
        NewActivation()
        ' An invalid-serial reply also updates RegBox: the error text is filled, Option1 is
        ' disabled and Option2 is selected.
        Dim reply As String = StringTable.Lookup(-631909146)
        Assert.Equal(Activation.serverResponse.InvalidSerial, Activation.ProcessReturn(reply, Activation.getAction(reply), Nothing))
        Assert.NotEqual(String.Empty, RegBox.txterror.Text)
        Assert.False(RegBox.Option1.Enabled)
        Assert.True(RegBox.Option2.Checked)
    End Sub

    <Fact>
    Public Sub ErrLogWritesADatedLineOnlyWhileTheLogIsAvailable()
        Dim path As String = TempFile("activation.log")
        ' ErrLog writes through Global.applog, and LogAvailable decides whether each call writes
        ' anything.
        [Global].applog = New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        Try
            [Global].LogAvailable = True
            ErrLog("checked the key", "Low")
            [Global].LogAvailable = False
            ErrLog("not written", "Low")
        Finally
            [Global].applog.Close()
        End Try
        Dim lines As String() = IO.File.ReadAllLines(path)
        Assert.Single(lines)
        Assert.EndsWith("[Low] checked the key", lines(0))
        ' Each line starts with a timestamp before " [", followed by the level in brackets and the
        ' message. The parsed time must be within five minutes of now.
        Assert.True(Date.Now.Subtract(Date.Parse(lines(0).Substring(0, lines(0).IndexOf(" [")))).TotalMinutes < 5)
    End Sub
End Class
