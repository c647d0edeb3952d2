''' <summary>
''' Tells how many days of the trial are left, from KeyFile's trial start and
''' KeyFileType.TrialLength. OK closes it.
''' </summary>
Public Class TrialBox
    Inherits Form
    Public lblDaysLeft As New Label
    Public btnOK As New Button

    Public Sub New()
        Dim daysLeft As Long = KeyFileType.TrialLength - DateDiff(DateInterval.Day, KeyFile.trialStartdate, Today)
        Text = [Global].productName
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(300, 96)
        lblDaysLeft.SetBounds(12, 12, 276, 40)
        lblDaysLeft.Text = "You have " & daysLeft & " days left in your trial of " & [Global].productName & "."
        btnOK.SetBounds(112, 60, 75, 24)
        btnOK.Text = "OK"
        btnOK.DialogResult = Windows.Forms.DialogResult.OK
        AcceptButton = btnOK
        Controls.AddRange(New Control() {lblDaysLeft, btnOK})
    End Sub
End Class
