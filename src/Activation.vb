Imports System.Drawing
Imports System.Windows.Forms
Imports System.Net.Sockets


''' <summary>
''' Runs the licence check at program start. It reads the encrypted key file, which is tied to this
''' machine, and asks the activation servers when they can be reached. When offline it falls back to
''' the error state stored in the key file, and it shows the registration and trial dialogs when
''' needed. Most members are Shared and work on shared state (KeyFile, RegBox, frmSplash,
''' keyFileLoc, ActivationInfo) that the constructor and CheckForKeyFile fill, so a construction
''' must come before Activated and the Shared helpers.
''' </summary>
Public Class Activation

    ''' <summary>
    ''' Instance field initialised before the constructor body runs, so the constructor can build
    ''' the log folder and log file paths from it.
    ''' </summary>
    Public ReadOnly appData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.Lookup(-631907044)


    ''' <summary>
    ''' Copies the product settings into [Global] and shared fields. It builds the key file path
    ''' under the common application data folder, with productName used for both the folder and the
    ''' file name, and creates the registration form. It then opens the log and fills the server
    ''' list. Logging errors and server list errors are caught separately, so neither stops
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal productName As String, ByVal TrialProductID As Integer, ByVal FullProductID As Integer, ByVal buyNowURL As String, ByVal theIcon As Icon, Optional ByVal SplashScreen As Form = Nothing)

        [Global].productName = productName
        [Global].TrialProductID = TrialProductID
        [Global].FullProductID = FullProductID
        ' keyFileLoc is the path that readKeyFile, CheckForKeyFile and WriteKeyFile all use;
        ' KeyFileLocation can replace it before Activated runs.
        keyFileLoc = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.Lookup(-631907230) & productName & StringTable.Lookup(-631907230) & productName & StringTable.Lookup(-631907174)
        _RegIcon = theIcon
        [Global].BuyURL = buyNowURL
        ' RegBox is created once per construction and reused by every dialog step; ProcessReturn,
        ' setErrorMode and setTrialProblemFlag change its controls before Activated shows it.
        RegBox = New frmRegister
        frmSplash = SplashScreen

        Try
            appStart = DateAndTime.Now
            ' ActivationInfo supplies the UID, MAC list, Windows product ID and affiliate used
            ' later in requests and in getKey; it is created inside the logging Try, so an
            ' exception here is handled like a logging failure.
            ActivationInfo = New ActInfo
            If Not IO.Directory.Exists(appData & StringTable.Lookup(-631907179)) Then
                MkDir(appData & StringTable.Lookup(-631907179))
            End If
            ' FileMode.Create truncates the log on each construction, and FileShare.ReadWrite lets
            ' other handles read or write the file while it is open here.
            applog = New IO.FileStream(appData & StringTable.Lookup(-631907199), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            LogAvailable = True
            ErrLog(StringTable.Lookup(-631907155) & Now.ToString, StringTable.Lookup(-631907117))
            ErrLog(StringTable.Lookup(-631907121), StringTable.Lookup(-631906533))
        Catch
            ' Any failure in the block above, including creating ActivationInfo or the log folder,
            ' only clears LogAvailable.
            LogAvailable = False
        End Try

        Try
            ' Each construction appends these four entries to the shared [Global].serverList: two
            ' hosts, each on port 80 and on port 63016. Constructing twice in one process
            ' therefore lists every endpoint twice.
            ServerList.Add(New ConnectionInfo(StringTable.Lookup(-631906553), 80))
            ServerList.Add(New ConnectionInfo(StringTable.Lookup(-631906553), 63016))
            ServerList.Add(New ConnectionInfo(StringTable.Lookup(-631906527), 80))
            ServerList.Add(New ConnectionInfo(StringTable.Lookup(-631906527), 63016))
        Catch ex As Exception
            ' An exception here, such as Add on a list that was never created, is logged and
            ' construction still completes.
            ErrLog(StringTable.Lookup(-631906484) & ex.Message, StringTable.Lookup(-631906533))
        End Try


    End Sub


    ''' <summary>
    ''' Single-call entry point: builds an Activation, which sets up the shared state, and returns
    ''' Activated. Any exception from either step is logged with its stack trace and reported as not
    ''' activated.
    ''' </summary>
    Public Shared Function checkActivation(ByVal productName As String, ByVal TrialProductID As Integer, ByVal FullProductID As Integer, ByVal buyNowURL As String, ByVal theIcon As Icon, Optional ByVal SplashScreen As Form = Nothing) As Boolean
        Dim returnvalue As Boolean = False
        Try
            Dim newActivationCheck As New Activation(productName, TrialProductID, FullProductID, buyNowURL, theIcon, SplashScreen)
            Return newActivationCheck.Activated

        Catch ex As Exception
            ErrLog(StringTable.Lookup(-631906449) & ex.Message & ex.StackTrace, StringTable.Lookup(-631906375))
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads and writes the shared [Global].serverList, so all instances see and change the same
    ''' list.
    ''' </summary>
    Public Property ServerList() As List(Of ConnectionInfo)
        Get
            Return [Global].serverList
        End Get
        Set(ByVal value As List(Of ConnectionInfo))
            [Global].serverList = value
        End Set
    End Property

    ''' <summary>
    ''' Empty while KeyFile is Nothing, that is, before a key file has been read or after reading
    ''' one failed.
    ''' </summary>
    Public ReadOnly Property Serial() As String
        Get
            If KeyFile IsNot Nothing Then
                Return KeyFile.Serial
            Else
                Return String.Empty
            End If
        End Get

    End Property

    Public Property KeyFileLocation() As String
        Get
            Return keyFileLoc
        End Get
        Set(ByVal value As String)
            keyFileLoc = value
        End Set
    End Property

    ''' <summary>
    ''' Shared and parameterised; it delegates to DriveID.getDriveSerial. getKey and oKey use the
    ''' same call on the system drive root, which binds key file encryption to that volume.
    ''' </summary>
    Public ReadOnly Shared Property VolumeSerialNumber(ByVal drivename As String) As String
        Get
            Return DriveID.getDriveSerial(drivename)
        End Get
    End Property

    ''' <summary>
    ''' Exposes the ActInfo built in the constructor, the same object that supplies UID, MAC and
    ''' product ID values to requests and keys.
    ''' </summary>
    Public ReadOnly Property WMI() As ActInfo
        Get
            Return ActivationInfo
        End Get

    End Property

    Public Property BuyURL() As String
        Get
            Return [Global].BuyURL
        End Get
        Set(ByVal value As String)
            [Global].BuyURL = value
        End Set
    End Property

    Public Property RegIcon() As Icon
        Get
            Return _RegIcon
        End Get
        Set(ByVal value As Icon)
            _RegIcon = value
        End Set
    End Property

    ''' <summary>
    ''' The form is shown at the start of Activated, which closes it again before returning; Nothing
    ''' turns all splash handling off.
    ''' </summary>
    Public Property SplashScreen() As Form
        Get
            Return frmSplash
        End Get
        Set(ByVal value As Form)
            frmSplash = value
        End Set
    End Property

    ''' <summary>
    ''' Outcomes of a server exchange: ProcessReturn maps each reply action to one of these, and
    ''' checkActivationWithServer adds ServerNotFound when no connection is made.
    ''' </summary>
    Public Enum serverResponse
        ActivationOK
        InvalidSerial
        KeyDisabled
        ReactivationNeeded
        PreviousTrialFound
        TrialOk
        TrialExpired
        BadActivation
        UnknownError
        ServerNotFound
        ActivateLimitExceeded
        ValidKey
    End Enum

    ''' <summary>
    ''' Decides whether the program may run and returns True only then. With no usable key file, the
    ''' registration dialog decides. For a trial key it checks for clock tampering, then expiry,
    ''' then asks the server, falling back to checkLocalActivation when offline. For a full key it
    ''' reactivates on a hardware change; otherwise it asks the server and also allows running when
    ''' no server can be reached.
    ''' </summary>
    Public Function Activated() As Boolean

        If frmSplash IsNot Nothing Then
            frmSplash.Show()
        End If
        ' CheckForKeyFile also sets KeyFile, which every branch below reads; it is True only for a
        ' decrypted, eight-field file with a non-empty serial.
        If CheckForKeyFile() Then
            If KeyFile.istrial Then
                ErrLog(StringTable.Lookup(-631906385), StringTable.Lookup(-631906367))
                ' A trial whose clock looks wound back must be confirmed by the server. Any answer
                ' other than ActivationOK, including ServerNotFound, marks the key file and forces
                ' registration.
                If KeyFile.isTimeTraveler Then
                    ErrLog(StringTable.Lookup(-631906319), StringTable.Lookup(-631906367))
                    ' The trial request joins a fixed prefix, the machine UID, serial, activation
                    ' code, trial product ID and trial start date with the shared field separator.
                    ' ProcessReturn may already have changed KeyFile and RegBox before this call
                    ' returns.
                    Dim caRequest As serverResponse = checkActivationWithServer(StringTable.Lookup(-631906321) & ActivationInfo.UID & StringTable.Lookup(-631906787) & KeyFile.Serial & StringTable.Lookup(-631906787) & KeyFile.ActivationCode & StringTable.Lookup(-631906787) & TrialProductID & StringTable.Lookup(-631906787) & KeyFile.trialStartdate.ToString)

                    If caRequest = serverResponse.ActivationOK Then
                        ErrLog(StringTable.Lookup(-631906717), StringTable.Lookup(-631906367))
                        If frmSplash IsNot Nothing Then
                            frmSplash.Close()
                        End If

                        ' KeyFile is read again here because ProcessReturn may have rewritten it
                        ' during the request; the TrialBox appears only while the key is still a
                        ' trial.
                        If KeyFile.istrial Then
                            Dim objTrialBox As New TrialBox
                            objTrialBox.ShowDialog()
                        End If
                        If frmSplash IsNot Nothing Then
                            frmSplash.Close()
                        End If
                        Return True
                    Else
                        If frmSplash IsNot Nothing Then
                            frmSplash.Close()
                        End If
                        ErrLog(StringTable.Lookup(-631906795) & caRequest.ToString & StringTable.Lookup(-631906768), StringTable.Lookup(-631906367))
                        ' True stores the tamper error type, removes the new-trial option and
                        ' shows a message before the dialog opens.
                        setTrialProblemFlag(True)
                        ' Only an OK result from the registration dialog lets the program run;
                        ' closing it any other way returns False.
                        If RegBox.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            If KeyFile.istrial Then
                                Dim objTrialBox As New TrialBox
                                objTrialBox.ShowDialog()
                            End If
                            ErrLog(StringTable.Lookup(-631906735), StringTable.Lookup(-631906367))
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            Return True
                        Else
                            ErrLog(StringTable.Lookup(-631906696), StringTable.Lookup(-631906367))
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            Return False
                        End If
                    End If

                Else
                    ErrLog(StringTable.Lookup(-631906684), StringTable.Lookup(-631906367))
                    ' An expired trial goes straight to registration without contacting the
                    ' server.
                    If KeyFile.expired Then
                        ErrLog(StringTable.Lookup(-631906637), StringTable.Lookup(-631906367))
                        If frmSplash IsNot Nothing Then
                            frmSplash.Close()
                        End If
                        ' False stores the expiry error type; that same string is an action
                        ' ProcessReturn handles, so checkLocalActivation can replay it offline
                        ' later.
                        setTrialProblemFlag(False)
                        If RegBox.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            If KeyFile.istrial Then
                                Dim objTrialBox As New TrialBox
                                objTrialBox.ShowDialog()
                            End If

                            ErrLog(StringTable.Lookup(-631906609), StringTable.Lookup(-631906367))
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            Return True
                        Else
                            ErrLog(StringTable.Lookup(-631906696), StringTable.Lookup(-631906367))
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            Return False
                        End If
                    Else
                        ErrLog(StringTable.Lookup(-631906570), StringTable.Lookup(-631906367))
                        ' testServer only opens and closes a connection. The request that follows
                        ' can still fail to connect, which is why ServerNotFound is handled
                        ' separately below.
                        If testServer() Then
                            ErrLog(StringTable.Lookup(-631908079), StringTable.Lookup(-631906367))
                            Dim caRequest As serverResponse = checkActivationWithServer(StringTable.Lookup(-631906321) & ActivationInfo.UID & StringTable.Lookup(-631906787) & KeyFile.Serial & StringTable.Lookup(-631906787) & KeyFile.ActivationCode & StringTable.Lookup(-631906787) & TrialProductID & StringTable.Lookup(-631906787) & KeyFile.trialStartdate.ToString)
                            If caRequest = serverResponse.ActivationOK Then
                                ErrLog(StringTable.Lookup(-631908096), StringTable.Lookup(-631906367))
                                If frmSplash IsNot Nothing Then
                                    frmSplash.Close()
                                End If
                                If KeyFile.istrial Then
                                    Dim objTrialBox As New TrialBox
                                    objTrialBox.ShowDialog()
                                End If
                                If frmSplash IsNot Nothing Then
                                    frmSplash.Close()
                                End If
                                Return True
                            ElseIf caRequest = serverResponse.ServerNotFound Then
                                ErrLog(StringTable.Lookup(-631908063), StringTable.Lookup(-631906367))
                                If frmSplash IsNot Nothing Then
                                    frmSplash.Close()
                                End If
                                ' Offline, the ErrorType stored in the key file decides instead of
                                ' the server.
                                Return checkLocalActivation()
                            Else
                                ErrLog(StringTable.Lookup(-631907991) & caRequest.ToString & StringTable.Lookup(-631906768), StringTable.Lookup(-631906367))
                                ' For any other reply, ProcessReturn has already set up RegBox's
                                ' error display, and this dialog decides the result.
                                If RegBox.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                    ErrLog(StringTable.Lookup(-631906609), StringTable.Lookup(-631906367))
                                    If frmSplash IsNot Nothing Then
                                        frmSplash.Close()
                                    End If
                                    If KeyFile.istrial Then
                                        Dim objTrialBox As New TrialBox
                                        objTrialBox.ShowDialog()
                                    End If
                                    If frmSplash IsNot Nothing Then
                                        frmSplash.Close()
                                    End If
                                    Return True
                                Else
                                    ErrLog(StringTable.Lookup(-631906696), StringTable.Lookup(-631906367))
                                    If frmSplash IsNot Nothing Then
                                        frmSplash.Close()
                                    End If
                                    Return False
                                End If
                            End If
                        Else
                            ErrLog(StringTable.Lookup(-631907943), StringTable.Lookup(-631906367))
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            Return checkLocalActivation()
                        End If

                    End If
                End If
            Else
                ErrLog(StringTable.Lookup(-631907962), StringTable.Lookup(-631906367))
                ' A full key on changed hardware only sends the reactivation request. This branch
                ' then reaches the end of the method, closes the splash and returns False.
                If KeyFile.hasHardwareChanged Then
                    ErrLog(StringTable.Lookup(-631907929), StringTable.Lookup(-631906367))
                    reactivate()
                Else
                    ErrLog(StringTable.Lookup(-631907900), StringTable.Lookup(-631906367))
                    If testServer() Then
                        ErrLog(StringTable.Lookup(-631908079), StringTable.Lookup(-631906367))
                        ' The full-key request uses FullProductID and carries no trial start date.
                        Dim caRequest As serverResponse = checkActivationWithServer(StringTable.Lookup(-631906321) & ActivationInfo.UID & StringTable.Lookup(-631906787) & KeyFile.Serial & StringTable.Lookup(-631906787) & KeyFile.ActivationCode & StringTable.Lookup(-631906787) & FullProductID)
                        ' ServerNotFound counts as success here, so a full key still runs when the
                        ' server drops between testServer and the request.
                        If caRequest = serverResponse.ActivationOK Or caRequest = serverResponse.ServerNotFound Then
                            ErrLog(StringTable.Lookup(-631907853), StringTable.Lookup(-631906367))
                            If frmSplash IsNot Nothing Then
                                frmSplash.Close()
                            End If
                            Return True
                        Else
                            ErrLog(StringTable.Lookup(-631908328) & caRequest.ToString & StringTable.Lookup(-631906768), StringTable.Lookup(-631906367))
                            If RegBox.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                ErrLog(StringTable.Lookup(-631906609), StringTable.Lookup(-631906367))
                                If frmSplash IsNot Nothing Then
                                    frmSplash.Close()
                                End If
                                If KeyFile.istrial Then
                                    Dim objTrialBox As New TrialBox
                                    objTrialBox.ShowDialog()
                                End If
                                If frmSplash IsNot Nothing Then
                                    frmSplash.Close()
                                End If
                                Return True
                            Else
                                ErrLog(StringTable.Lookup(-631906696), StringTable.Lookup(-631906367))
                                If frmSplash IsNot Nothing Then
                                    frmSplash.Close()
                                End If
                                Return False
                            End If
                        End If
                    Else
                        ' With no reachable server, a full key is accepted on the strength of the
                        ' local file alone.
                        ErrLog(StringTable.Lookup(-631908344), StringTable.Lookup(-631906367))
                        ErrLog(StringTable.Lookup(-631907853), StringTable.Lookup(-631906367))
                        If frmSplash IsNot Nothing Then
                            frmSplash.Close()
                        End If
                        Return True
                    End If
                End If
            End If
        Else
            ' No usable key file: the user must register or start a trial through RegBox.
            ErrLog(StringTable.Lookup(-631908346), StringTable.Lookup(-631906367))
            If frmSplash IsNot Nothing Then
                frmSplash.Close()
            End If
            ErrLog(StringTable.Lookup(-631908246), StringTable.Lookup(-631906367))
            Dim dr As DialogResult = RegBox.ShowDialog()
            If dr = Windows.Forms.DialogResult.OK Then
                ' productID is compared with the trial ID to decide whether to show the trial
                ' window after a successful registration.
                If productID = TrialProductID Then
                    Dim objTrialBox As New TrialBox
                    objTrialBox.ShowDialog()
                End If
                ErrLog(StringTable.Lookup(-631908213) & productName & StringTable.Lookup(-631907244), StringTable.Lookup(-631906367))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                Return True
            Else
                ErrLog(StringTable.Lookup(-631908138), StringTable.Lookup(-631906367))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                Return False
            End If
        End If
        ' Reached only by the hardware-change branch; every other branch returns earlier.
        If frmSplash IsNot Nothing Then
            frmSplash.Close()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends request to the first server in ServerList that answers and returns ProcessReturn's
    ''' answer for its reply, or ServerNotFound when no server answers.
    ''' </summary>
    Public Shared Function checkActivationWithServer(ByVal request As String) As serverResponse
        ' ActivationController.Connect returns Nothing when no server answers; that becomes
        ' ServerNotFound without any exchange.
        Dim stream As NetworkStream = ActivationController.Connect()
        If stream Is Nothing Then Return serverResponse.ServerNotFound
        Try
            ' The request is written and the reply read over the same stream using PublicKey. The
            ' reply bytes are turned into a string, and its first field is taken as the action.
            SecureChannel.AttemptWriteTrialKeyRequest(PublicKey, request, stream)
            Dim reply As String = byteArrayToString(SecureChannel.ReadBytes(PublicKey, stream))
            Return ProcessReturn(reply, getAction(reply), stream)
        Finally
            stream.Close()
        End Try
    End Function

    ''' <summary>
    ''' True when a server in ServerList answers.
    ''' </summary>
    Private Shared Function testServer() As Boolean
        Dim stream As NetworkStream = ActivationController.Connect()
        If stream Is Nothing Then Return False
        ' The connection is closed right away and nothing is sent; the result only shows that some
        ' server answered.
        stream.Close()
        Return True
    End Function

    ''' <summary>
    ''' Offline decision from the stored key file. An ErrorType equal to the table value (compared
    ''' lower-cased) lets the program run. Any other value is replayed through ProcessReturn as if
    ''' the server had sent it, so the same error text and dialog setup appear, and the registration
    ''' dialog then decides.
    ''' </summary>
    Private Shared Function checkLocalActivation() As Boolean
        If KeyFile.ErrorType.ToLower = StringTable.Lookup(-631908105) Then
            ErrLog(StringTable.Lookup(-631908124), StringTable.Lookup(-631907566))
            If frmSplash IsNot Nothing Then
                frmSplash.Close()
            End If
            If KeyFile.istrial Then
                Dim objTrialBox As New TrialBox
                objTrialBox.ShowDialog()
            End If
            Return True
        Else
            ErrLog(StringTable.Lookup(-631907528) & KeyFile.ErrorType.ToString & StringTable.Lookup(-631906768), StringTable.Lookup(-631907566))
            ' Passing Nothing as the stream works because every handler that closes the stream
            ' checks it first.
            ProcessReturn(KeyFile.ErrorType, KeyFile.ErrorType, Nothing)
            If RegBox.ShowDialog = Windows.Forms.DialogResult.OK Then
                ErrLog(StringTable.Lookup(-631906609), StringTable.Lookup(-631907566))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                If KeyFile.istrial Then
                    Dim objTrialBox As New TrialBox
                    objTrialBox.ShowDialog()
                End If
                Return True
            Else
                ErrLog(StringTable.Lookup(-631906696), StringTable.Lookup(-631907566))
                ' This cancel path leaves frmSplash open; both callers in Activated close it
                ' before calling.
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Chooses the product ID from the trial state and sends a reactivation request. The request's
    ''' outcome acts only through ProcessReturn's changes to KeyFile and RegBox.
    ''' </summary>
    Private Shared Sub reactivate()
        Dim pid As Integer
        If KeyFile.istrial Then
            pid = TrialProductID
        Else
            pid = FullProductID
        End If
        ' The string is built by ReturnNewActString and sent as a normal server request.
        Dim rString As String = ReturnNewActString(KeyFile.Serial, StringTable.Lookup(-631907529), pid)
        checkActivationWithServer(rString)

    End Sub

    ''' <summary>
    ''' Builds key material from the system drive's volume serial, the Windows product ID and the
    ''' product name between two fixed strings. True returns the IV and False the 256-bit AES key,
    ''' and readKeyFile and WriteKeyFile pass False then True. A change of system volume or Windows
    ''' product ID stops existing key files from decrypting, which readKeyFile reports as no key
    ''' file.
    ''' </summary>
    Private Shared Overloads Function getKey(ByVal AES As Boolean) As Byte()
        Dim key As String = DriveID.getDriveSerial(IO.Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)))
        key &= ActivationInfo.WindowsProductID
        key &= StringTable.Lookup(-631907494) & productName & StringTable.Lookup(-631907502)

        If AES Then
            Return OBVATO.Crypto.generateKeyAES(key, OBVATO.Crypto.KeyStrength.IV)
        Else
            Return OBVATO.Crypto.generateKeyAES(key, OBVATO.Crypto.KeyStrength.AES_256)
        End If


    End Function

    ''' <summary>
    ''' Alternative key derivation used only as readKeyFile's fallback: it puts the Desktop folder
    ''' path in place of the Windows product ID. Files it decrypts are rewritten with getKey.
    ''' </summary>
    Private Shared Overloads Function oKey(ByVal AES As Boolean) As Byte()
        Dim key As String = DriveID.getDriveSerial(IO.Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)))
        key &= Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        key &= StringTable.Lookup(-631907494) & productName & StringTable.Lookup(-631907502)

        If AES Then
            Return OBVATO.Crypto.generateKeyAES(key, OBVATO.Crypto.KeyStrength.IV)
        Else
            Return OBVATO.Crypto.generateKeyAES(key, OBVATO.Crypto.KeyStrength.AES_256)
        End If

    End Function

    ''' <summary>
    ''' Records a trial problem: True stores one error type and False another, sets
    ''' activationProblem and saves the file. It then removes the new-trial option from RegBox and
    ''' tells the user. An exception, such as KeyFile being Nothing, is logged and swallowed, so the
    ''' steps after it are skipped.
    ''' </summary>
    Private Shared Sub setTrialProblemFlag(ByVal timeTravelOrExpired As Boolean)
        Try
            KeyFile.activationProblem = True
            If timeTravelOrExpired Then
                KeyFile.ErrorType = StringTable.Lookup(-631907460)
            Else
                KeyFile.ErrorType = StringTable.Lookup(-631907479)
            End If
            WriteKeyFile(KeyFile)
            RegBox.Option1.Visible = False
            RegBox.Option1.Enabled = False
            RegBox.HasTrialProblem()
            MsgBox(StringTable.Lookup(-631907482) & productName & StringTable.Lookup(-631907441))
        Catch ex As Exception
            ErrLog(StringTable.Lookup(-631907820) & ex.Message, StringTable.Lookup(-631907840))
        End Try
    End Sub

    ''' <summary>
    ''' Loads KeyFile from keyFileLoc and reports whether it is usable. When the file exists,
    ''' KeyFile is reassigned even if False is returned, so it may be Nothing afterwards.
    ''' </summary>
    Private Shared Function CheckForKeyFile() As Boolean
        ErrLog(StringTable.Lookup(-631907790), StringTable.Lookup(-631907764))
        If System.IO.File.Exists(keyFileLoc) Then
            ErrLog(StringTable.Lookup(-631907728), StringTable.Lookup(-631907764))
            KeyFile = readKeyFile()
            If KeyFile Is Nothing Then
                ErrLog(StringTable.Lookup(-631907698), StringTable.Lookup(-631907764))
                Return False
            ElseIf KeyFile.Serial Is Nothing Then
                ErrLog(StringTable.Lookup(-631907631), StringTable.Lookup(-631907764))
                Return False
            ElseIf KeyFile.Serial <> String.Empty Then
                ErrLog(StringTable.Lookup(-631909111), StringTable.Lookup(-631907764))
                Return True
            Else
                ErrLog(StringTable.Lookup(-631907698), StringTable.Lookup(-631907764))
                Return False
            End If
        End If
        ErrLog(StringTable.Lookup(-631909077), StringTable.Lookup(-631907764))
        Return False
    End Function

    ''' <summary>
    ''' Returns the text before the first field separator, or the whole reply when there is none;
    ''' for a three-field reply, the action is the first field. Contains is called on data, so a
    ''' Nothing reply throws.
    ''' </summary>
    Public Shared Function getAction(ByVal data As String) As String
        If data.Contains(StringTable.Lookup(-631906787)) Then
            Dim dsplit() As String = Split(data, StringTable.Lookup(-631906787))
            Return dsplit(0)
        Else
            Return data
        End If
    End Function

    ''' <summary>
    ''' Reads and decrypts the key file, first with getKey and then with oKey. The plain text must
    ''' split into exactly eight fields: serial, MAC list, activation code, error type, problem
    ''' flag, trial flag, trial start date and last run date. Any other count, empty text, a missing
    ''' file, two failed decryptions or any exception gives Nothing.
    ''' </summary>
    Private Shared Function readKeyFile() As KeyFileType
        Dim result As String
        Dim returnKeyFile As KeyFileType
        Dim transferKeyfile As Boolean
        Try
            If System.IO.File.Exists(keyFileLoc) Then
                result = My.Computer.FileSystem.ReadAllText(keyFileLoc)
                Try
                    ErrLog(StringTable.Lookup(-631908993), StringTable.Lookup(-631908975))
                    ' getKey(False) is the key and getKey(True) the IV, the same order
                    ' WriteKeyFile uses.
                    result = OBVATO.Crypto.DecryptString(result, getKey(False), getKey(True), Nothing)
                    ErrLog(StringTable.Lookup(-631908989), StringTable.Lookup(-631908975))
                Catch
                    ErrLog(StringTable.Lookup(-631908912), StringTable.Lookup(-631908975))
                    Try
                        result = OBVATO.Crypto.DecryptString(result, oKey(False), oKey(True), Nothing)
                        ' set a flag to transfer from old keyfile to new keyfile using new encryption key
                        transferKeyfile = True
                        ErrLog(StringTable.Lookup(-631908892), StringTable.Lookup(-631908975))
                    Catch
                        Return Nothing
                    End Try
                End Try

                If result.Length < 1 Then
                    Return Nothing
                End If
                result = result
                Dim segments As String() = Split(result, StringTable.Lookup(-631906787))
                ' WriteKeyFile writes seven fields plus one appended date, which gives the eight
                ' fields this count requires.
                If segments.Length = 8 Then
                    returnKeyFile = New KeyFileType
                    returnKeyFile.Serial = segments(0)
                    ' MAC addresses inside the second field are split on '*'.
                    returnKeyFile.MACaddresses = segments(1).Split("*"c)
                    returnKeyFile.ActivationCode = segments(2)
                    returnKeyFile.ErrorType = segments(3)
                    ' When a KeyFileType member is not a String, the text is converted implicitly;
                    ' text that cannot convert throws, and the outer Catch returns Nothing.
                    returnKeyFile.activationProblem = segments(4)
                    returnKeyFile.istrial = segments(5)
                    returnKeyFile.trialStartdate = segments(6)
                    returnKeyFile.LastRunDate = segments(7)
                    If transferKeyfile Then
                        ErrLog(StringTable.Lookup(-631909327), StringTable.Lookup(-631908975))
                        ' Re-encrypts a file that was read with oKey under getKey, so the next
                        ' read succeeds on the first attempt.
                        WriteKeyFile(returnKeyFile)
                    End If
                    Return returnKeyFile
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ErrLog(ex.Message, StringTable.Lookup(-631908975))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The request consists only of a fixed prefix followed by ActivationInfo.Affiliate.
    ''' </summary>
    Public Shared Function ReturnNewActString(ByRef Serial As String, ByVal foundout As String, ByVal productID As String, Optional ByVal CustomerID As Integer = -1) As String
        Dim request As String
        request = StringTable.Lookup(-631909269) & ActivationInfo.Affiliate
        Return request
    End Function

    ''' <summary>
    ''' Forces RegBox onto the serial path: the new-trial option is disabled and Option2 is
    ''' selected.
    ''' </summary>
    Public Shared Sub DisableNewTrial()
        RegBox.Option1.Enabled = False
        RegBox.Option2.Checked = True
    End Sub

    ''' <summary>
    ''' Serialises a key file into the eight-field layout readKeyFile parses, encrypts it with
    ''' getKey, creates the folder and overwrites keyFileLoc. It returns False instead of throwing
    ''' when building the text, creating the folder or writing fails.
    ''' </summary>
    Public Shared Function WriteKeyFile(ByVal myKeyFile As KeyFileType) As Boolean
        WriteKeyFile = False
        Try
            Dim resultstring As String = String.Empty
            Try

                ' The seventh field is the trial start date for a trial key and today's date for a
                ' full key.
                If myKeyFile.istrial Then
                    resultstring = myKeyFile.Serial & StringTable.Lookup(-631906787) & String.Join(StringTable.Lookup(-631906925), myKeyFile.MACaddresses) & StringTable.Lookup(-631906787) & myKeyFile.ActivationCode & StringTable.Lookup(-631906787) & myKeyFile.ErrorType & StringTable.Lookup(-631906787) & myKeyFile.activationProblem & StringTable.Lookup(-631906787) & myKeyFile.istrial & StringTable.Lookup(-631906787) & myKeyFile.trialStartdate
                Else
                    resultstring = myKeyFile.Serial & StringTable.Lookup(-631906787) & String.Join(StringTable.Lookup(-631906925), myKeyFile.MACaddresses) & StringTable.Lookup(-631906787) & myKeyFile.ActivationCode & StringTable.Lookup(-631906787) & myKeyFile.ErrorType & StringTable.Lookup(-631906787) & myKeyFile.activationProblem & StringTable.Lookup(-631906787) & myKeyFile.istrial & StringTable.Lookup(-631906787) & Today
                End If
            Catch ex As Exception
                Return False
            End Try

            ' The eighth field is today's date, except under the tamper error type set by
            ' setTrialProblemFlag(True), where the stored LastRunDate is kept.
            If myKeyFile.ErrorType <> StringTable.Lookup(-631907460) Then
                resultstring &= StringTable.Lookup(-631906787) & Today
            Else
                resultstring &= StringTable.Lookup(-631906787) & myKeyFile.LastRunDate
            End If
            resultstring = OBVATO.Crypto.EncryptString(resultstring, getKey(False), getKey(True))

            ' The folder must exist first; when it cannot be created, the folder name is logged
            ' and nothing is written.
            If Not fileManipulation.CreateDirectoryRecursive(IO.Path.GetDirectoryName(keyFileLoc)) Then
                ErrLog(StringTable.Lookup(-631909219) & System.IO.Path.GetDirectoryName(keyFileLoc) & StringTable.Lookup(-631909200), StringTable.Lookup(-631909207))
                Return False
            End If
            ' OpenMode.Output replaces any existing file, and file number 1 must not already be
            ' open elsewhere in the program. PrintLine adds a line terminator after the
            ' ciphertext.
            FileOpen(1, keyFileLoc, OpenMode.Output)
            PrintLine(1, resultstring)
            FileClose(1)

            Return True
        Catch ex As Exception
            ErrLog(StringTable.Lookup(-631909154) & ex.Message, StringTable.Lookup(-631909133))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Acts on a server reply: action is its first field and dSplit holds all fields. Each case
    ''' updates KeyFile, RegBox or the splash and returns the matching serverResponse. Most error
    ''' cases store the action itself as KeyFile.ErrorType through the String overload of
    ''' setTrialProblemFlag, which is what lets checkLocalActivation replay them offline.
    ''' </summary>
    Public Shared Function ProcessReturn(ByVal data As String, ByVal action As String, ByVal stream As NetworkStream) As serverResponse
        Dim passback As String
        Dim dSplit() As String = Split(data, StringTable.Lookup(-631906787))
        Select Case action
            Case StringTable.Lookup(-631909146)
                ErrLog(StringTable.Lookup(-631908589), StringTable.Lookup(-631908546))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                ' This resolves to the String overload, so ErrorType becomes this action and
                ' RegBox is left to the lines below.
                setTrialProblemFlag(StringTable.Lookup(-631909146))
                RegBox.txterror.Text = StringTable.Lookup(-631908572)
                setErrorMode()
                DisableNewTrial()
                RegBox.txterror.Visible = True
                Return serverResponse.InvalidSerial
            Case StringTable.Lookup(-631908492)
                ErrLog(StringTable.Lookup(-631908511), StringTable.Lookup(-631908546))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                setTrialProblemFlag(StringTable.Lookup(-631908492))
                setErrorMode()
                RegBox.txterror.Text = StringTable.Lookup(-631908474) & productName & StringTable.Lookup(-631908413)
                DisableNewTrial()
                RegBox.txterror.Visible = True

                ' This case shows the registration dialog itself before returning; callers in
                ' Activated may then show it again.
                RegBox.ShowDialog()
                Return serverResponse.ActivateLimitExceeded
            Case StringTable.Lookup(-631908803)
                ErrLog(StringTable.Lookup(-631908822), StringTable.Lookup(-631908546))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                setTrialProblemFlag(StringTable.Lookup(-631908803))
                setErrorMode()
                DisableNewTrial()
                RegBox.txterror.Text = StringTable.Lookup(-631908790)

                RegBox.txterror.Visible = True

                Return serverResponse.KeyDisabled

            Case StringTable.Lookup(-631908761)
                ErrLog(StringTable.Lookup(-631908716), StringTable.Lookup(-631908546))
                ' Len returns 0 for Nothing, so this test also covers a missing serial.
                If Len(KeyFile.Serial) < 2 Then
                    readKeyFile()
                End If
                ' Clears the error state with the value every successful activation writes, then
                ' releases RestrictClose so RegBox can actually close.
                KeyFile.ErrorType = StringTable.Lookup(-631908673)
                WriteKeyFile(KeyFile)
                RegBox.RestrictClose = False
                RegBox.Close()

                Return serverResponse.ActivationOK


            Case StringTable.Lookup(-631908692)
                ErrLog(StringTable.Lookup(-631908647), StringTable.Lookup(-631908546))
                If Len(KeyFile.Serial) < 2 Then
                    readKeyFile()
                End If
                KeyFile.ErrorType = StringTable.Lookup(-631908673)
                WriteKeyFile(KeyFile)
                RegBox.RestrictClose = False
                RegBox.Close()
                Return serverResponse.ActivationOK
            ' For the case that returns PreviousTrialFound, RegBox is set to require a serial:
            ' Option2 is checked and the serial box enabled.
            Case StringTable.Lookup(-631908669)
                ErrLog(StringTable.Lookup(-631908624), StringTable.Lookup(-631908546))
                If stream IsNot Nothing Then
                    stream.Close()
                End If
                setErrorMode()
                RegBox.txterror.Text = StringTable.Lookup(-631910096)
                DisableNewTrial()
                RegBox.txterror.Visible = True
                RegBox.Option2.Checked = True
                RegBox.txtSerial.Enabled = True

                Return serverResponse.PreviousTrialFound
            ' The reply must carry at least four fields: the action, then the serial, activation
            ' code and trial start date. Fewer fields raise IndexOutOfRangeException to the
            ' caller. A fresh KeyFile with the current MAC list and a cleared error replaces the
            ' old one.
            Case StringTable.Lookup(-631910069)
                ErrLog(StringTable.Lookup(-631908624), StringTable.Lookup(-631908546))
                KeyFile = New KeyFileType
                KeyFile.Serial = dSplit(1)
                KeyFile.ActivationCode = dSplit(2)
                KeyFile.trialStartdate = dSplit(3)
                KeyFile.istrial = True
                KeyFile.MACaddresses = ActivationInfo.mac
                KeyFile.ErrorType = StringTable.Lookup(-631908673)
                KeyFile.activationProblem = False
                WriteKeyFile(KeyFile)
                RegBox.ActivationSuccess()
                ' Setting DialogResult to OK closes RegBox if it is shown modally and makes its
                ' ShowDialog return OK.
                RegBox.DialogResult = Windows.Forms.DialogResult.OK

                Return serverResponse.ActivationOK
            Case StringTable.Lookup(-631910017)
                ErrLog(StringTable.Lookup(-631910036), StringTable.Lookup(-631908546))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                ' The String overload stores the expiry error type, then the Boolean overload
                ' stores the same value, updates RegBox and shows its message.
                setTrialProblemFlag(StringTable.Lookup(-631907479))
                setTrialProblemFlag(False)
                RegBox.txterror.Text = StringTable.Lookup(-631909997)
                Return serverResponse.KeyDisabled


            ' Matches the ErrorType written by setTrialProblemFlag(False), so an expired trial
            ' replayed offline by checkLocalActivation lands here.
            Case StringTable.Lookup(-631907479)

                ErrLog(StringTable.Lookup(-631909922), StringTable.Lookup(-631908546))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                setTrialProblemFlag(StringTable.Lookup(-631907479))
                setTrialProblemFlag(False)
                RegBox.txterror.Text = StringTable.Lookup(-631909902) & productName & StringTable.Lookup(-631910368)
                Return serverResponse.TrialExpired

            ' Field 1 is the activation code, field 2 the trial flag and field 3 the serial, and a
            ' trial starts today. Unlike the new-trial case, RegBox is told of success before the
            ' file is written.
            Case StringTable.Lookup(-631910211)
                ErrLog(StringTable.Lookup(-631910230), StringTable.Lookup(-631908546))
                KeyFile = New KeyFileType
                passback = dSplit(1)
                KeyFile.ActivationCode = dSplit(1)
                KeyFile.MACaddresses = ActivationInfo.mac
                KeyFile.istrial = dSplit(2)
                KeyFile.Serial = dSplit(3)
                If KeyFile.istrial Then
                    KeyFile.trialStartdate = Today
                End If

                KeyFile.ErrorType = StringTable.Lookup(-631908673)
                KeyFile.activationProblem = False
                RegBox.ActivationSuccess()
                WriteKeyFile(KeyFile)
                Return serverResponse.ActivationOK
            Case StringTable.Lookup(-631910205) 'bad activation
                ErrLog(StringTable.Lookup(-631910160), StringTable.Lookup(-631908546))
                If frmSplash IsNot Nothing Then
                    frmSplash.Close()
                End If
                setTrialProblemFlag(StringTable.Lookup(-631910205))
                ' The same message goes to RegBox's error box and to a message box.
                RegBox.txterror.Text = String.Empty & productName & StringTable.Lookup(-631909578)
                MsgBox(String.Empty & productName & StringTable.Lookup(-631909578))
                Return serverResponse.BadActivation
            ' Returns ValidKey without changing KeyFile or RegBox.
            Case StringTable.Lookup(-631909411)
                ErrLog(StringTable.Lookup(-631909431), StringTable.Lookup(-631908546))
                Dim datatosave As String = data.Substring(data.IndexOf(StringTable.Lookup(-631906787)) + 1)
                Return serverResponse.ValidKey
            ' Any action not listed, including an unexpected ErrorType replayed by
            ' checkLocalActivation, closes the stream and shows a generic message.
            Case Else
                ErrLog(StringTable.Lookup(-631909402), StringTable.Lookup(-631908546))
                If stream IsNot Nothing Then
                    stream.Close()
                End If
                MsgBox(StringTable.Lookup(-631909841))
                Return serverResponse.UnknownError
        End Select

    End Function

    ''' <summary>
    ''' Returns RegBox to its first step with the error controls usable: closing is restricted, OK
    ''' is disabled and progress is reset. Any exception shows a message box instead of propagating.
    ''' </summary>
    Public Shared Sub setErrorMode()
        Try
            RegBox.Activate()

            RegBox.RestrictClose = True
            RegBox.currentStep = 1
            RegBox.Frame4.Visible = False
            RegBox.txtRegWelcome.Enabled = True
            RegBox.Option2.Enabled = True
            RegBox.OKButton.Enabled = False
            RegBox.ProgressBar1.Value = 0
            RegBox.OKButton.Visible = True
            RegBox.cmbFoundOut.Visible = False
            RegBox.lblFoundout.Visible = False
            RegBox.frame1.Visible = True


        Catch
            MsgBox(StringTable.Lookup(-631909709))
        End Try
    End Sub

    ''' <summary>
    ''' Stores issue as ErrorType, sets activationProblem and saves, without touching RegBox. It
    ''' does nothing and returns False when no key file is loaded, whereas the Boolean overload
    ''' catches and logs that case.
    ''' </summary>
    Private Shared Function setTrialProblemFlag(ByVal issue As String) As Boolean
        If KeyFile IsNot Nothing Then
            KeyFile.ErrorType = issue
            KeyFile.activationProblem = True
            WriteKeyFile(KeyFile)
            Return True
        End If
        Return False
    End Function

End Class
