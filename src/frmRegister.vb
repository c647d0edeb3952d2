' Runs a step-by-step product activation dialog in which the user picks a trial or enters a
' purchased serial, fills in personal details, and exchanges caret-delimited requests with an
' activation server. OKButton_Click drives the flow through currentStep: step 1 either moves
' straight on for a trial or verifies the serial over a connection from ActivationController, and
' step 2 checks the details with CheckTrialInput and sends the registration. ActivationType is set
' from the radio buttons on every OK click and decides which branch each step takes and which
' fields are required. RestrictClose and ActivateSuccess together decide whether closing asks for
' confirmation.
Imports CoreClasses.Global
Imports System.Net.Sockets

Public Class frmRegister
  Inherits System.Windows.Forms.Form
  ''' <summary>
  ''' 2 means the trial option (Option1) and 1 means the serial option; OKButton_Click resets it on
  ''' every click, and CheckTrialInput reads it to decide how many fields to require.
  ''' </summary>
  Public ActivationType As Int16
  Public HasSerial As Boolean
  ''' <summary>
  ''' Wizard position used by OKButton_Click: 1 is serial/trial choice, 2 is personal details, 3 is
  ''' the status frame, where the OK button is hidden so no further case is reached.
  ''' </summary>
  Public currentStep As Int16
  Public ActivateSuccess As Boolean
  Public Serial As String
  Public exitnow As Boolean
  Public isInternetAvailible As Boolean
  ''' <summary>
  ''' When True, FormClosing asks the user to confirm leaving before activation completes;
  ''' TrialProblem sets it and btnFinish_Click clears it.
  ''' </summary>
  Public RestrictClose As Boolean
  Public showTwindow As Boolean
  ''' <summary>
  ''' Each activation exchange opens a new stream through ActivationController.Connect into this
  ''' field and closes it when the exchange finishes.
  ''' </summary>
  Dim tcpConnection As NetworkStream

#Region "            Core Functions"

  ''' <summary>
  ''' Switches the dialog to its completion view: the entry frame and buttons are hidden and only
  ''' the Finish button remains. Setting ActivateSuccess keeps FormClosing from showing its
  ''' unactivated-exit prompt.
  ''' </summary>
  Public Sub ActivationSuccess()
    frame1.Visible = False
    btnhelp.Visible = False
    btnBuy.Visible = False
    OKButton.Visible = False
    Frame4.Visible = True
    ProgressBar1.Visible = False
    Frame4.BringToFront()
    lblPleaseWait.Visible = False
    lblActComplete.Visible = True
    btnFinish.Enabled = True
    btnFinish.Visible = True
    btnhelp.Enabled = False
    btnhelp.Visible = False
    ActivateSuccess = True
  End Sub

  Private Sub btnBuy_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnBuy.Click
    Dim cmd As String = String.Empty
    ' regGetBuyURL returns Nothing when neither registry key exists, and in VB comparing Nothing
    ' with String.Empty using = is True, so a missing key also falls back to the fixed link.
    If IS_REG_NOW_APP Then
      cmd = regGetBuyURL("QuareFen", "Registry Now!", "4.7")
      If (cmd = String.Empty) Then
        cmd = "http://www.quarefen.com/forums/index.php?app=forums"
      End If
    Else
      cmd = BuyURL
    End If
    Process.Start(cmd)
  End Sub

  ''' <summary>
  ''' Reads the InstallPath value under HKEY_LOCAL_MACHINE\SOFTWARE\publisher\appName\appVer and, if
  ''' that is absent, under the Wow6432Node branch used for 32-bit entries on 64-bit Windows. It
  ''' returns Nothing when both are missing, which is the case btnBuy_Click handles.
  ''' </summary>
  Public Function regGetBuyURL(ByVal publisher As String, ByVal appName As String, ByVal appVer As String) As String
    Dim result As String
    Dim key As String = "\" + publisher + "\" + appName + "\" + appVer
    Dim prgram_files_path As String
    result = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE" + key, "InstallPath", Nothing))
    If (result Is Nothing) Then 'probably a x64 version
      result = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node" + key, "InstallPath", Nothing))
    End If
    prgram_files_path = result
    Return prgram_files_path
  End Function

  Private Sub btnFinish_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnFinish.Click
    ' Clearing RestrictClose first means the close that follows from setting DialogResult on a
    ' modal form does not prompt.
    RestrictClose = False
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub btnhelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnhelp.Click
    ' Opens the compiled help file found in the app folder under the startup path, named after the
    ' project, at the retail-build topic.
    Help.ShowHelp(Me, Application.StartupPath & "\app\" & App.ProjectName & ".chm", HelpNavigator.Topic, "/html/Build_Retail_Version.htm")
  End Sub

  Public Sub HasTrialProblem()
    TrialProblem()
  End Sub

  Private Sub frmRegister_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    ' A Ctrl+Shift key combination opens the dial-up form; any serial already typed is copied into
    ' KeyFile first, creating KeyFile if needed, so the other form can use it.
    If (eventArgs.KeyCode Or System.Windows.Forms.Keys.A) = System.Windows.Forms.Keys.A And eventArgs.Shift And eventArgs.Control Then
      Dim is_dial_up As New frmIsDialup
      If txtSerial.Text <> String.Empty Then
        If KeyFile Is Nothing Then
          KeyFile = New KeyFileType
        End If
        KeyFile.Serial = txtSerial.Text
      End If
      is_dial_up.Show()
    End If
  End Sub

  Private Sub frmRegister_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    ' The custom icon is applied only when one has been set; otherwise the designer icon stays.
    If Not _RegIcon Is Nothing Then Me.Icon = _RegIcon
    currentStep = 1
    txtRegWelcome.Text = "Thank you for choosing " & [Global].productName & vbCrLf & "This is your first time trying it out and using it. You may process with the trial version, or if you have already purchased it, you may use the serial provided to you when you purchased it."
    txtRegWelcome.Enabled = True
    ' Tooltip setup is treated as optional: any exception is swallowed so the form still loads.
    Try
      ToolTipHelper.setupToolTips(Me, ToolTip1)
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Forces the serial path: disabling Option1 and checking Option2 fires Option2_CheckedChanged,
  ''' which shows the serial box, and OK stays disabled until a serial is typed. RestrictClose makes
  ''' closing ask for confirmation.
  ''' </summary>
  Public Sub TrialProblem()
    RestrictClose = True
    Option1.Enabled = False
    Option2.Checked = True
    txtRegWelcome.Enabled = True
    cmbFoundOut.Enabled = True
    OKButton.Enabled = False
  End Sub

#End Region 

#Region "            Helper Functions"
  ''' <summary>
  ''' Checks fields in order and stops at the first failure, showing a message and focusing that
  ''' field. The trial type (2) needs only name and e-mail; type 1 also needs phone, address, city,
  ''' state, zip and a country selection.
  ''' </summary>
  Public Function CheckTrialInput() As Boolean
    Dim continueon As Boolean

    If txtFirstName.Text = String.Empty Then
      continueon = False
      MsgBox("Please enter your first name.")
      txtFirstName.Focus()
    ElseIf txtLastName.Text = String.Empty Then
      continueon = False
      MsgBox("Please enter your last name.")
      txtLastName.Focus()
    ElseIf txtemail.Text = String.Empty Or Not txtemail.Text.Contains("@") Or Not txtemail.Text.Contains(".") Then
      continueon = False
      MsgBox("Please enter your e-mail address.")
      txtemail.Focus()
    ElseIf ActivationType = 1 Then
      If txtPhone.Text = String.Empty Then
        continueon = False
        MsgBox("Please enter your phone number.")
        txtPhone.Focus()
      ElseIf txtAddress.Text = String.Empty Then
        continueon = False
        MsgBox("Please enter your address.")
        txtAddress.Focus()
      ElseIf txtCity.Text = String.Empty Then
        continueon = False
        MsgBox("Please enter your city.")
        txtCity.Focus()
      ElseIf txtState.Text = String.Empty Then
        continueon = False
        MsgBox("Please enter your state/province.")
        txtState.Focus()
      ElseIf txtZip.Text = String.Empty Then
        continueon = False
        MsgBox("Please enter your zip/postal code.")
        txtZip.Focus()
      ElseIf cboCountry.SelectedIndex = -1 Then
        continueon = False
        MsgBox("Please enter your country.")
        cboCountry.Focus()
      Else
        continueon = True
      End If
    Else
      continueon = True
    End If
    Return continueon
  End Function
#End Region

#Region "            Events"
  Private Sub frmRegister_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    Dim cancel As Boolean = e.Cancel
    Dim UnloadMode As System.Windows.Forms.CloseReason = e.CloseReason
    ' Starts as Nothing, which converts to the zero enum value rather than Cancel, so when no
    ' prompt is shown the close goes ahead.
    Dim ConfirmUnload As MsgBoxResult = Nothing

    If RestrictClose Then
      If Not ActivateSuccess Then 'Only want to show the confirm window if close is not from a successful activation
        ConfirmUnload = MsgBox([Global].productName & " has not yet been activated. Do you want to exit?", MsgBoxStyle.OkCancel, "Activation Warning")
      End If
      ' Only a Cancel answer blocks the close; OK, or no prompt at all after a successful
      ' activation, lets the form close.
      If ConfirmUnload = MsgBoxResult.Cancel Then
        cancel = True
      End If
    End If
    e.Cancel = cancel
  End Sub

  Private Sub OKButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OKButton.Click
    If Option1.Checked Then
      ActivationType = 2
    Else
      ActivationType = 1
    End If
    ' Step 1 either advances a trial straight to the details frame or verifies a serial with the
    ' server; step 2 sends the registration for whichever type was chosen.
    Select Case currentStep
      Case 1 'Basic Info

        ErrLog("               Clicked OK On Serial Options!", "Low")

        Dim newserver As Activation.serverResponse
        ' The trial branch needs no server call at this step; it only locks the choice controls
        ' and opens the name and e-mail fields.
        If ActivationType = 2 Then
          'Case 1 Trial
          productID = TrialProductID

          ErrLog("               Trial Key Generating...", "Low")
          ErrLog("               Retrieved Temporary Serial: ", "Low")

          frame1.Visible = False
          Frame3.Visible = True
          currentStep = 2
          txtSerial.Enabled = False
          gbOptional.Visible = False
          Option1.Enabled = False
          Option2.Enabled = False
          cmbFoundOut.Enabled = False

          txtFirstName.Enabled = True
          txtLastName.Enabled = True
          txtemail.Enabled = True
          txtFirstName.Focus()
        Else
          'Case 2 Full
          productID = FullProductID
          ErrLog("               Serial Accepted With Program Version...", "Low")
          ErrLog("               Opening TCP Connection...", "Low")
          'Begin TCP Connection Here

          tcpConnection = ActivationController.Connect()
          ErrLog("               Sending Serial For Verification...", "Low")
          If Not tcpConnection Is Nothing Then
            gbOptional.Visible = True 'Show Advanced Options
            ErrLog("               Writing Serial Request...", "Low")
            ' The serial check request is the typed serial prefixed with "!"; the reply is read as
            ' ASCII text and passed to Activation.getAction and ProcessReturn to get a
            ' serverResponse.
            SecureChannel.AttemptWriteTrialKeyRequest(PublicKey, "!" & txtSerial.Text, tcpConnection)
            ErrLog("               Trial Key Information Written...", "Low")

            Dim ReturnString() As String
            Dim MoonReturn As String = System.Text.ASCIIEncoding.ASCII.GetString(SecureChannel.ReadBytes(PublicKey, tcpConnection))
            ErrLog("               Server Has Responded...", "Low")
            ErrLog("               Waiting For Server...", "Low")
            Dim MoonAction As String
            MoonAction = Activation.getAction(MoonReturn)
            newserver = Activation.ProcessReturn(MoonReturn, MoonAction, tcpConnection)

            ErrLog("               Closing Connection...", "Low")
            ' The connection is closed before the reply is acted on, so each step uses a new
            ' connection.
            tcpConnection.Close()
            ErrLog("               Disconnected...", "Low")
            Select Case newserver
              Case Activation.serverResponse.ValidKey
                ' A valid-key reply is split on "^" and field 1 must equal FullProductID; for a
                ' reply "a^b", ReturnString(1) is "b". Responses other than ValidKey and
                ' InvalidSerial change nothing and show no message.
                ReturnString = MoonReturn.Split("^"c)
                If FullProductID = ReturnString(1) Then
                  ErrLog("               Serial OK! Allowing Processing...", "Low")
                  frame1.Visible = False
                  Frame3.Visible = True
                  currentStep = 2
                  txtSerial.Enabled = False
                  Option1.Enabled = False
                  Option2.Enabled = False
                  cmbFoundOut.Enabled = False

                  txtFirstName.Enabled = True
                  txtLastName.Enabled = True
                  txtemail.Enabled = True
                  txtFirstName.Focus()
                Else
                  ErrLog("               Invalid Serial version! Not Permitting Processing...", "Low")
                  MsgBox("The key number you typed-in is not valid for this Version. Please try again.")
                End If
              Case Activation.serverResponse.InvalidSerial
                ErrLog("               Serial Error! Not Permitting Processing...", "Low")
                MsgBox("Sorry, the key number you typed-in for " & [Global].productName & " does not exist. Please paste the registration number you recieved in your e-mail into the field below and try again.")
                Exit Sub
            End Select
          Else
            ErrLog("               Internet Not Connected! Not Permitting Processing...", "Low")
            MsgBox("Error in Attempting to connect. Please try again later, all retry attempts failed.")
          End If

        End If

      Case 2 'Personal Information
        ErrLog("               Clicked OK On Serial Options...", "Low")

        If ActivationType = 2 Then
          ErrLog("               Checking Trial Information...", "Low")
          If CheckTrialInput() = True Then
            txtFirstName.Enabled = False
            txtLastName.Enabled = False
            txtemail.Enabled = False
            Frame3.Visible = False
            Frame4.Visible = True 'Activation Status Update
            currentStep = 3 'Activation Status Update
            OKButton.Visible = False

            ProgressBar1.Value = 0 'Init Progress bar
            ' The trial registration moves the bar through four stages: connected, request built,
            ' reply read, reply processed.
            ProgressBar1.Maximum = 4 ' End of Sequence

            ErrLog("               Attempting Activation Connection", "Low")
            tcpConnection = ActivationController.Connect
            If Not tcpConnection Is Nothing Then
              Dim WriteThis As String
              Dim MoonReturn As String
              Dim MoonAction As String

              ErrLog("               Active Connection", "Low")
              '           Begin TCP Activation
              ProgressBar1.Value = 1
              Dim FoundFrom As String
              ' With nothing picked in the optional source list, the placeholder text is sent in
              ' its place.
              If cmbFoundOut.SelectedIndex = -1 Then
                FoundFrom = "Select Source (Optional)"
              Else
                FoundFrom = cmbFoundOut.Text
              End If
              ErrLog("               Writing Credentials", "Low")
              ' The trial request holds 14 caret-separated fields: machine and product
              ' identifiers, the user's name and e-mail, MAC addresses joined with ".", then
              ' hardware, language, source and affiliate values. It is sent with a "*" prefix
              ' after the opening "(".
              WriteThis = "(" + ActivationInfo.osserial + "^" & TrialProductID & "^" & txtFirstName.Text & "^" & txtLastName.Text & "^" & txtemail.Text & "^" & String.Join(".", ActivationInfo.mac)
              WriteThis = WriteThis & "^" & ActivationInfo.OS & "^" & ActivationInfo.RAM & "^" & ActivationInfo.Language & "^" & ActivationInfo.CPU & "^" & ActivationInfo.Video & "^" & FoundFrom & "^" & ActivationInfo.CPUmaxSpeed & "^" & ActivationInfo.Affiliate
              ProgressBar1.Value = 2
              '                Begin Writing the string for the new Activation Information
              ErrLog("               Writing Trial Credentials", "Low")
              SecureChannel.AttemptWriteTrialKeyRequest(PublicKey, "*" & WriteThis, tcpConnection)
              ErrLog("               Waiting For Response", "Low")
              MoonReturn = System.Text.ASCIIEncoding.ASCII.GetString(SecureChannel.ReadBytes(PublicKey, tcpConnection))
              ErrLog("               Server Has Responded...", "Low")
              'Should Respond
              ProgressBar1.Value = 3
              ErrLog("               Response Recieved", "Low")

              MoonAction = Activation.getAction(MoonReturn)
              'Execute return code here, update new activation code on the server.
              Activation.ProcessReturn(MoonReturn, MoonAction, tcpConnection)

              ProgressBar1.Value = 4
              tcpConnection.Close()
            Else
              MsgBox("Error in Attempting to connect. Please try again later, all retry attempts failed.")
              ' Setting DialogResult to Abort on a modal form closes it with that result.
              Me.DialogResult = Windows.Forms.DialogResult.Abort
            End If
          End If
        Else
          If CheckTrialInput() = True Then
            ProgressBar1.Value = 0 'Init Progress bar
            ProgressBar1.Maximum = 5 ' End of Sequence

            tcpConnection = ActivationController.Connect
            If Not tcpConnection Is Nothing Then
              ProgressBar1.Value = 1
              Dim WriteThis() As String
              'Begin Serial Verify
              WriteThis = {txtSerial.Text, txtFirstName.Text, txtLastName.Text, txtemail.Text, _
                           txtState.Text, txtAddress.Text, cboCountry.Text, txtZip.Text, txtPhone.Text, txtCity.Text}
              Dim WriteThistoString As String
              WriteThistoString = String.Join("^", WriteThis)
              WriteThistoString = "?" & WriteThistoString
              SecureChannel.AttemptWriteTrialKeyRequest(PublicKey, WriteThistoString, tcpConnection)
              Dim MoonReturn As Byte() = SecureChannel.ReadBytes(PublicKey, tcpConnection)
              ' The server reply is read as ASCII text and converted with CInt, so it is expected
              ' to be numeric; that number is passed to ReturnNewActString.
              Dim CheckSerialRegister As Integer = CInt(System.Text.ASCIIEncoding.ASCII.GetString(MoonReturn))
              ProgressBar1.Value = 2
              'Begin Activate Serial for full verioon of MoonPhase
              Dim FoundFrom As String
              If cmbFoundOut.SelectedIndex = -1 Then
                FoundFrom = "Select Source (Optional)"
              Else
                FoundFrom = cmbFoundOut.Text
              End If
              ProgressBar1.Value = 3
              ' The activation string is written through ActivationController.WriteString rather
              ' than through the tcpConnection used just before.
              ActivationController.WriteString(Activation.ReturnNewActString(txtSerial.Text, FoundFrom, FullProductID, CheckSerialRegister))

              Option1.Enabled = False
              Option2.Enabled = False
              cmbFoundOut.Enabled = False
              frame1.Visible = False
              Frame4.Visible = True
              currentStep = 3
              OKButton.Visible = False
              tcpConnection.Close()
            Else
              MsgBox("Error in Attempting to connect. Please try again later, all retry attempts failed.")
            End If
          End If
        End If
    End Select
  End Sub

  Private Sub Option1_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option1.CheckedChanged
    ' CheckedChanged fires for both checking and unchecking, so only the radio button that became
    ' checked acts.
    If CType(eventSender, System.Windows.Forms.RadioButton).Checked Then
      If Option1.Checked Then
        txtSerial.Visible = False
        label1.Visible = False
        OKButton.Enabled = True
        ' Choosing the trial discards any serial typed, so a later switch back starts empty.
        txtSerial.Text = String.Empty
      Else
        txtSerial.Visible = False
        label1.Visible = False
      End If
    End If
  End Sub

  Public Sub Option2_CheckedChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles Option2.CheckedChanged
    If Option2.Checked Then
      If Option2.Checked Then
        txtSerial.Visible = True
        label1.Visible = True
        ' OK stays disabled until txtSerial_TextChanged sees a non-empty serial.
        OKButton.Enabled = False
      Else
        cmbFoundOut.Focus()
        txtSerial.Visible = False
        label1.Visible = False
      End If
    End If
  End Sub

  Private Sub frmRegister_tmrNeedsActivationCheck_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrNeedsActivationCheck.Tick
    ' Turns the timer off on its first tick, so it fires at most once per enabling and does
    ' nothing else.
    tmrNeedsActivationCheck.Enabled = False
  End Sub

  ''' <summary>
  ''' Keeps OK enabled only while the serial box has text, so the serial path cannot go on with an
  ''' empty serial.
  ''' </summary>
  Private Sub txtSerial_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSerial.TextChanged
    If txtSerial.Text <> String.Empty Then
      OKButton.Enabled = True
    Else
      OKButton.Enabled = False
    End If
  End Sub

#End Region
End Class
