''' <summary>
''' For a user without a lasting connection: shows the serial in KeyFile and this machine's UID to
''' quote when activating by other means. It writes nothing and grants nothing.
''' </summary>
Public Class frmIsDialup
    Inherits Form
    Public lblInfo As New Label
    Public txtSerial As New TextBox
    Public txtUID As New TextBox
    Public WithEvents btnClose As New Button

    Public Sub New()
        Text = [Global].productName
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(320, 136)
        lblInfo.SetBounds(12, 12, 296, 32)
        lblInfo.Text = "Quote this serial and machine ID to activate " & [Global].productName & " by other means."
        txtSerial.SetBounds(12, 48, 296, 20)
        txtSerial.ReadOnly = True
        txtUID.SetBounds(12, 74, 296, 20)
        txtUID.ReadOnly = True
        btnClose.SetBounds(122, 104, 75, 24)
        btnClose.Text = "Close"
        Controls.AddRange(New Control() {lblInfo, txtSerial, txtUID, btnClose})
    End Sub

    ''' <summary>
    ''' Reads KeyFile when shown, since frmRegister copies the typed serial there after creating
    ''' this form.
    ''' </summary>
    Private Sub frmIsDialup_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If KeyFile IsNot Nothing Then txtSerial.Text = KeyFile.Serial
        txtUID.Text = ActivationInfo.UID
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
