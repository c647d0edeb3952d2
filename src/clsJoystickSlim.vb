Imports SlimDX.DirectInput
Imports System.Drawing
Imports System.Xml

Public Class clsJoystickSlim

#Region "Properties"
    ''' <summary>
    ''' The open device used by every query method. It is Nothing until CreateDevice or
    ''' findWorkingJoystick succeeds, and ReleaseDevice sets it back to Nothing.
    ''' </summary>
    Public joystickInner As Joystick
    ''' <summary>
    ''' Only isWorking writes this, storing the state it read; the other methods read fresh state
    ''' from joystickInner instead.
    ''' </summary>
    Public state As New JoystickState

    Public numPOVs As Integer

    Public SliderCount As Integer
    ''' <summary>
    ''' Set from the device's port display name when CreateDevice opens a device by enumeration, or
    ''' from a "name" element on load, and written back by getJoystickSettingsXML.
    ''' </summary>
    Public name As String
    ''' <summary>
    ''' Set only by CreateDevice, to the instance GUID of the device it opened;
    ''' getJoystickSettingsXML saves it so the same device can be reopened on load.
    ''' </summary>
    Private foundDeviceGuid As Guid
    ''' <summary>
    ''' Default axis threshold on the -1000..1000 scale that CreateDevice sets, so 170 means an axis
    ''' must be more than 17% of the way from center to its end.
    ''' </summary>
    Public movementTolerance As Double = 170
    ''' <summary>
    ''' Only loaded and saved within this class.
    ''' </summary>
    Public mouseSpeed As UInteger = 60
#End Region

#Region "Funct"
    ''' <summary>
    ''' Returns each attached device of the given class, keyed by instance GUID, with its product
    ''' name, without opening any of them.
    ''' </summary>
    Public Function getJoystickList(ByVal theDeviceClass As DeviceClass, ByVal handle As IntPtr) As Dictionary(Of Guid, String)
        Dim retVal As New Dictionary(Of Guid, String)
        Dim directInputObj As New DirectInput()
        For Each current As DeviceInstance In directInputObj.GetDevices(theDeviceClass, DeviceEnumerationFlags.AttachedOnly)
            Try
                ' Dictionary.Add throws on a repeated GUID; the empty Catch keeps the first name
                ' and carries on.
                retVal.Add(current.InstanceGuid, current.ProductName)
            Catch
            End Try
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Like getJoystickList, but also opens each listed device in exclusive background mode.
    ''' joystickInner ends up holding the last device whose Joystick was built, and foundDeviceGuid
    ''' is left as it was, so getGUID does not report that device.
    ''' </summary>
    Public Function findWorkingJoystick(ByVal theDeviceClass As DeviceClass, ByVal handle As IntPtr) As Dictionary(Of Guid, String)
        Dim retVal As New Dictionary(Of Guid, String)

        Dim directInputObj As New DirectInput()
        For Each current As DeviceInstance In directInputObj.GetDevices(theDeviceClass, DeviceEnumerationFlags.AttachedOnly)
            Try
                retVal.Add(current.InstanceGuid, current.ProductName)
                ' Reached only when Add succeeded, so a repeated GUID is not opened a second time;
                ' each success replaces the previous joystickInner.
                joystickInner = New Joystick(directInputObj, current.InstanceGuid)
                joystickInner.SetCooperativeLevel(handle, (CooperativeLevel.Exclusive Or CooperativeLevel.Background))
            Catch
            End Try
        Next
        Return retVal
    End Function

    Public Function getGUID() As String
        Dim retVal As String = String.Empty
        Try
            retVal = foundDeviceGuid.ToString()
        Catch ex2 As Exception
        End Try

        Return retVal
    End Function


    ''' <summary>
    ''' Opens the requested device, then scales its axes and acquires it. When guid is omitted or
    ''' fails to open and no device is already held, it tries the attached game controllers in turn
    ''' instead. Example: with two controllers attached and no guid, both are opened in turn, and
    ''' joystickInner, foundDeviceGuid and name end up describing the second. A device opened by
    ''' guid gets neither a cooperative level nor a name here.
    ''' </summary>
    Public Sub CreateDevice(ByVal handle As IntPtr, Optional ByVal guid As Guid = Nothing)
        Dim directInputObj As New DirectInput()

        ' Nothing for a Guid structure is the empty Guid, so this branch runs only when the caller
        ' passed one.
        If Not guid = Nothing Then
            Try
                joystickInner = New Joystick(directInputObj, guid)
                foundDeviceGuid = guid
            Catch ex As Exception
            End Try
        End If
        ' Also skipped when joystickInner still holds a device from an earlier call; that device
        ' is then rescaled and acquired below. ReleaseDevice is what makes a fresh enumeration
        ' happen.
        If joystickInner Is Nothing Then
            Try
                ' Each controller that opens overwrites the previous one, so the loop leaves the
                ' last one that opened; a failing controller only skips itself.
                For Each current As DeviceInstance In directInputObj.GetDevices(DeviceClass.GameController, DeviceEnumerationFlags.AttachedOnly)
                    Try
                        joystickInner = New Joystick(directInputObj, current.InstanceGuid)
                        foundDeviceGuid = current.InstanceGuid

                        ' Set the cooperative level for this instance.
                        joystickInner.SetCooperativeLevel(handle, CooperativeLevel.Background Or CooperativeLevel.Nonexclusive)
                        name = joystickInner.Properties.PortDisplayName
                    Catch ex As DirectInputException
                    End Try

                Next
            Catch ex As Exception

            End Try
        End If
        ' If we don't have a device, return.
        If joystickInner Is Nothing Then Exit Sub

        ' Start by going through each object to find the axis and set their ranges.
        For Each objectInstance As DeviceObjectInstance In joystickInner.GetObjects()
            ' ObjectType is a flag set, so the And test picks out every kind of axis object; the
            ' range set below is the scale that the axis thresholds in this class are measured on.
            If (objectInstance.ObjectType And ObjectDeviceType.Axis) <> 0 Then

                joystickInner.GetObjectPropertiesById(CInt(objectInstance.ObjectType)).SetRange(-1000, 1000)


            End If
        Next


        ' And, acquire the devices.
        joystickInner.Acquire()

    End Sub

    ''' <summary>
    ''' Clearing the field after disposing is what lets the next CreateDevice enumerate again
    ''' instead of reusing the old object.
    ''' </summary>
    Public Sub ReleaseDevice()
        If joystickInner IsNot Nothing Then
            joystickInner.Unacquire()
            joystickInner.Dispose()
        End If
        joystickInner = Nothing
    End Sub

    ''' <summary>
    ''' Reports whether any axis of the chosen stick is more than toleranceLevel from center. A
    ''' stickNumber below zero checks X, Y and all three rotations, 0 checks X and Y, and 1 checks
    ''' the rotations; enableZ adds Z to the below-zero and 1 cases. Any other stickNumber returns
    ''' False, and so does any exception, including having no device open. Example: X = -300 with
    ''' the default 170 gives |-300| &gt; 170, so the result is True.
    ''' </summary>
    Public Function isMovement(ByVal enableZ As Boolean, Optional ByVal toleranceLevel As Double = -555, Optional ByVal stickNumber As Integer = -555) As Boolean
        Dim retVal As Boolean = False
        Try
            ' -555 marks "not given"; passing -555 on purpose also falls back to
            ' movementTolerance.
            If toleranceLevel = -555 Then
                toleranceLevel = movementTolerance
            End If
            retVal = False
            If stickNumber < 0 Then
                'non selected
                If enableZ = False Then
                    ' Or does not short-circuit, so every term is evaluated and each one reads its
                    ' own fresh state from the device.
                    If Math.Abs(Me.joystickInner.GetCurrentState().X) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().Y) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationX) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationY) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationZ) > toleranceLevel Then
                        retVal = True
                    End If
                Else
                    'enable Z as well
                    If Math.Abs(Me.joystickInner.GetCurrentState().X) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().Y) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationX) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationY) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().Z) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationZ) > toleranceLevel Then
                        retVal = True
                    End If
                End If
            ElseIf stickNumber = 0 Then
                ' x y
                If Math.Abs(Me.joystickInner.GetCurrentState().X) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().Y) > toleranceLevel Then
                    retVal = True
                End If
            ElseIf stickNumber = 1 Then
                ' Without enableZ, stick 1 still counts RotationZ; enableZ only adds Z.
                If enableZ = False Then
                    If Math.Abs(Me.joystickInner.GetCurrentState().RotationX) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationY) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationZ) > toleranceLevel Then
                        retVal = True
                    End If
                Else
                    'enable z as well
                    If Math.Abs(Me.joystickInner.GetCurrentState().RotationX) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationY) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().Z) > toleranceLevel Or Math.Abs(Me.joystickInner.GetCurrentState().RotationZ) > toleranceLevel Then
                        retVal = True
                    End If
                End If
            End If
        Catch ex2 As Exception
        End Try
        Return retVal
    End Function

    'of the stick that moves the most what is the direction
    Public Function movementDirection(ByVal joystickNumber As Integer) As Double
        ' For stick 0, returns the DirectionOfLine angle of X and Y. For stick 1, it passes the
        ' RotationY/RotationX pair and the Z/RotationZ pair to
        ' clsGraphicsPlaz.distanceBetweenPoints from the origin and returns the angle of whichever
        ' pair gives the larger value, taking Z/RotationZ on a tie. Any other number returns 0,
        ' and with no device open the state read throws.
        If joystickNumber = 0 Then
            'x y
            Return clsJoystickSlim.DirectionOfLine(0, 0, Me.joystickInner.GetCurrentState().X, Me.joystickInner.GetCurrentState().Y)
        ElseIf joystickNumber = 1 Then
            'rox roy, rozrot z
            If clsGraphicsPlaz.distanceBetweenPoints(0, 0, Me.joystickInner.GetCurrentState().RotationY, Me.joystickInner.GetCurrentState().RotationX) > clsGraphicsPlaz.distanceBetweenPoints(0, 0, Me.joystickInner.GetCurrentState().Z, Me.joystickInner.GetCurrentState().RotationZ) Then
                Return clsJoystickSlim.DirectionOfLine(0, 0, Me.joystickInner.GetCurrentState().RotationX, Me.joystickInner.GetCurrentState().RotationY)
            Else
                Return clsJoystickSlim.DirectionOfLine(0, 0, Me.joystickInner.GetCurrentState().Z, Me.joystickInner.GetCurrentState().RotationZ)
            End If
        End If
        Return 0
    End Function

    Private Sub lookForAxies(ByVal objectInstance As DeviceObjectInstance)

    End Sub

    ''' <summary>
    ''' Angle in degrees of the line from the first point to the second: 90 for negative dy, 270 for
    ''' positive dy, near 0 or 360 for positive dx, and near 180 for negative dx. Results fall
    ''' between 0 and 360. Example: dx = 1, dy = -1 gives 90 + atan(-1) in degrees = 90 - 45 = 45.
    ''' </summary>
    Public Shared Function DirectionOfLine(ByVal From_X As Single, ByVal From_Y As Single, ByVal To_X As Single, ByVal To_Y As Single) As Single
        Dim dy As Single = To_Y - From_Y
        Dim dx As Single = To_X - From_X

        If dy = 0 Then
            dy = 0.00001
        End If

        ' Atan only covers -90..90, so the sign of dy picks the half of the circle: 0..180 for
        ' negative dy, 180..360 for positive dy.
        If (dy < 0) Then
            Return 90 + Math.Atan(dx / dy) * CSng(180 / Math.PI)
        Else
            Return 270 + Math.Atan(dx / dy) * CSng(180 / Math.PI)
        End If
    End Function
    ''' <summary>
    ''' Maps an angle to one of eight directions by testing windows of 22.6 on each side, in the
    ''' order written. Neighbouring windows overlap by 0.2 degrees, and the earlier test wins there,
    ''' so 67.5 returns up rather than upRight. Every angle DirectionOfLine can return falls in some
    ''' window; an input outside all of them reaches the end with no Return and yields the default
    ''' value of direction.
    ''' </summary>
    Public Shared Function getDirectionName(ByVal directionSingle As Single) As direction
        'UP 90   +- 22.6
        If isClose(directionSingle, 90, 22.6) Then
            Return direction.up
        End If
        'upright 45
        If isClose(directionSingle, 45, 22.6) Then
            Return direction.upRight
        End If
        'right 0
        If isClose(directionSingle, 0, 22.6) Then
            Return direction.right
        End If
        'right 360
        If isClose(directionSingle, 360, 22.6) Then
            ' Both 0 and 360 mean right, since a line pointing right comes out of DirectionOfLine
            ' close to either end.
            Return direction.right
        End If
        'downright 315
        If isClose(directionSingle, 315, 22.6) Then
            Return direction.downRight
        End If
        'down 270
        If isClose(directionSingle, 270, 22.6) Then
            Return direction.down
        End If
        'downleft 225
        If isClose(directionSingle, 225, 22.6) Then
            Return direction.downLeft
        End If
        'left 180
        If isClose(directionSingle, 180, 22.6) Then
            Return direction.left
        End If
        'upleft 135
        If isClose(directionSingle, 135, 22.6) Then
            Return direction.upLeft
        End If

    End Function

    ''' <summary>
    ''' Compares absolute values, so the sign of either argument is ignored and -45 counts as close
    ''' to 45. The test is strict, so a difference of exactly range is not close.
    ''' </summary>
    Public Shared Function isClose(ByRef num1 As Single, ByRef num2 As Single, ByRef range As Single) As Boolean
        Dim retVal As Boolean = False
        If (Math.Abs(Math.Abs(num1) - Math.Abs(num2))) < range Or (Math.Abs(Math.Abs(num2) - Math.Abs(num1))) < range Then
            retVal = True
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Converts polar coordinates to a point, with 0 degrees along +X and 90 along +Y, which is
    ''' below the center in screen coordinates; DirectionOfLine instead reports a line toward
    ''' negative Y as 90. Example: center (10, 10), radius 5, angle 90 gives (10, 15).
    ''' </summary>
    Public Shared Function DegreesToPoint(ByVal CircleCenter As Point, ByVal Radius As Single, ByVal angle As Single) As Point
        Dim AsRadians As Single = CSng(angle * (Math.PI / 180))
        Dim Y As Single = CSng(CircleCenter.Y + Radius * Math.Sin(AsRadians))
        Dim X As Single = CSng(CircleCenter.X + Radius * Math.Cos(AsRadians))
        Return New Point(CInt(X), CInt(Y))
    End Function
    ''' <summary>
    ''' Converts an arc length to the angle in degrees it spans: the arc's share of the
    ''' circumference times 360. A radius of 0 returns 0. Example: radius 10 and length 31.4159 give
    ''' 360 * 31.4159 / 62.8319 = 180. With no As clause, the result comes back as Object.
    ''' </summary>
    Public Shared Function findAngle(ByVal circleCenter As Point, ByVal radius As Double, ByVal curvedLength As Double)
        Dim retval As Double = 0
        If radius <> 0 Then
            retval = (360) * ((curvedLength) / (2 * Math.PI * radius))
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Returns, in radians from 0 to π, the angle between segment p1-p2 and the +X axis: the dot
    ''' product with (1, 0) divided by the segment's length. It cannot tell a segment above the axis
    ''' from one below. Example: p1 (0, 0), p2 (0, 5) gives Acos(0 / 5) = π / 2. Equal points give 0
    ''' / 0, so the result is NaN.
    ''' </summary>
    Public Function findAngle(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point) As Double
        ' get the segment's delta x and y
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y

        ' get the angle from (p1.X, p1.Y) to (p2.X, p2.Y)
        Dim dx2 As Double = 1
        Dim dy2 As Double = 0
        Return Math.Acos((dx * dx2 + dy * dy2) / Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' <summary>
    ''' Returns the pressed state of each button by index, or Nothing when the state cannot be read,
    ''' such as with no device open.
    ''' </summary>
    Public Function getButtons() As Boolean()
        Dim buttons As Boolean() = Nothing
        Try
            buttons = Me.joystickInner.GetCurrentState.GetButtons
        Catch ex As Exception

        End Try

        Return buttons
    End Function


    ''' <summary>
    ''' Lists the indices of pressed buttons as strings, so buttons 0 and 3 held give "0" and "3";
    ''' these are the button tokens that isButtonDown and the tracked lists match. A failed read
    ''' gives an empty list.
    ''' </summary>
    Public Function getButtonsDownList() As List(Of String)
        Dim retval As New List(Of String)
        Dim buttons As Boolean() = getButtons()
        If buttons IsNot Nothing Then
            For i = 0 To UBound(buttons)
                If buttons(i) = True Then
                    retval.Add(i)
                End If
            Next
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Adds one token per hat that is not centered: "POV" followed by the name from
    ''' getDirectionNameString. An unrecognised reading gives plain "POV", and two hats pointing the
    ''' same way give the same token twice. A read error returns what was collected so far.
    ''' </summary>
    Public Function getPovDownList() As List(Of String)
        Dim retval As New List(Of String)
        Try
            Dim povs = Me.joystickInner.GetCurrentState().GetPointOfViewControllers
            If povs IsNot Nothing Then
                For i = 0 To UBound(povs)
                    ' Negative readings mean the hat is centered; pressed positions are hundredths
                    ' of a degree clockwise from north.
                    If povs(i) > -1 Then
                        retval.Add("POV" & getDirectionNameString(getDirectionFromPOV(povs(i))))
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Divides a POV reading by 4500, one eighth of the 36000-step circle, and casts the quotient
    ''' to direction, so 9000 gives 2.
    ''' </summary>
    Public Function getDirectionFromPOV(ByVal thePovValue As Integer) As direction
        Return CType((thePovValue / 4500), direction)
    End Function

    ''' <summary>
    ''' Returns the spelling used in POV tokens, or an empty string for a value outside the eight
    ''' listed. Tokens compared elsewhere must match these exact spellings, including the lowercase
    ''' "l" in "upleft".
    ''' </summary>
    Public Shared Function getDirectionNameString(ByVal direction As direction) As String
        Dim retval As String = String.Empty
        If direction = CoreClasses.direction.up Then
            retval = "up"
        ElseIf direction = CoreClasses.direction.upRight Then
            retval = "upRight"
        ElseIf direction = CoreClasses.direction.right Then
            retval = "right"
        ElseIf direction = CoreClasses.direction.downRight Then
            retval = "downRight"
        ElseIf direction = CoreClasses.direction.down Then
            retval = "down"
        ElseIf direction = CoreClasses.direction.downLeft Then
            retval = "downLeft"
        ElseIf direction = CoreClasses.direction.left Then
            retval = "left"
        ElseIf direction = CoreClasses.direction.upLeft Then
            retval = "upleft"
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Compares the caller's tracked list of held tokens with what is held now and returns the
    ''' tracked entries that are no longer held. autoRemove drops those entries from the caller's
    ''' list, and autoAdd appends newly held tokens not already in it. Example: tracked "0", "x" and
    ''' now held "x", "-y" returns "0", and with both flags set leaves the list as "x", "-y".
    ''' </summary>
    Public Function getButtonsAndAxiesPressedList(ByRef buttonsAndAxiesDownList As List(Of String), ByVal autoRemove As Boolean, ByVal autoAdd As Boolean) As List(Of String)
        Dim retVal As New List(Of String)
        Dim currentList As List(Of String) = getButtonsDownList()
        currentList.AddRange(getAxiesAboveThreshold())
        currentList.AddRange(getPovDownList())

        For i = 0 To buttonsAndAxiesDownList.Count - 1
            If currentList.Contains(buttonsAndAxiesDownList(i)) = False Then
                retVal.Add(buttonsAndAxiesDownList(i))
            End If
        Next

        ' Loops over retVal, not the caller's list, so the caller's list can be edited inside the
        ' loop.
        If autoRemove Then
            For Each Butt In retVal
                buttonsAndAxiesDownList.Remove(Butt)
            Next
        End If

        If autoAdd Then
            For Each Butt In currentList
                If buttonsAndAxiesDownList.Contains(Butt) = False Then
                    buttonsAndAxiesDownList.Add(Butt)
                End If
            Next
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Button indices come first, then axis names, then POV names, each from its own state read.
    ''' </summary>
    Public Function getButtonsAndAxiesDownList() As List(Of String)
        Dim retval As List(Of String) = getButtonsDownList()
        retval.AddRange(getAxiesAboveThreshold())
        retval.AddRange(getPovDownList())
        Return retval
    End Function

    ''' <summary>
    ''' Adds one token per axis past the threshold: the axis name for positive values, or the name
    ''' with a leading "-" for negative ones, so an axis adds at most one token. Values from
    ''' -threshold to threshold, including exactly ±threshold, add nothing. Example: X = 500 and Y =
    ''' -170 with threshold 170 give only "x". An exception partway through returns the tokens
    ''' gathered so far.
    ''' </summary>
    Public Function getAxiesAboveThreshold(Optional ByVal theTolerance As Integer = -555) As List(Of String)
        Dim threshold As Integer
        If theTolerance = -555 Then
            ' Math.Round uses banker's rounding, so a tolerance of 170.5 becomes 170 and 171.5
            ' becomes 172.
            threshold = Math.Round(Me.movementTolerance)
        Else
            threshold = theTolerance
        End If
        Dim retval As New List(Of String)
        If joystickInner IsNot Nothing Then
            Try
                If Me.joystickInner.GetCurrentState.X > threshold Then
                    retval.Add("x")
                End If
                If Me.joystickInner.GetCurrentState.X < -threshold Then
                    retval.Add("-x")
                End If

                If Me.joystickInner.GetCurrentState.Y > threshold Then
                    retval.Add("y")
                End If
                If Me.joystickInner.GetCurrentState.Y < -threshold Then
                    retval.Add("-y")
                End If

                If Me.joystickInner.GetCurrentState.Z > threshold Then
                    retval.Add("z")
                End If
                If Me.joystickInner.GetCurrentState.Z < -threshold Then
                    retval.Add("-z")
                End If

                If Me.joystickInner.GetCurrentState.AccelerationX > threshold Then
                    retval.Add("aX")
                End If
                If Me.joystickInner.GetCurrentState.AccelerationX < -threshold Then
                    retval.Add("-aX")
                End If

                If Me.joystickInner.GetCurrentState.AccelerationY > threshold Then
                    retval.Add("aY")
                End If
                If Me.joystickInner.GetCurrentState.AccelerationY < -threshold Then
                    retval.Add("-aY")
                End If

                If Me.joystickInner.GetCurrentState.AccelerationZ > threshold Then
                    retval.Add("aZ")
                End If
                If Me.joystickInner.GetCurrentState.AccelerationZ < -threshold Then
                    retval.Add("-aZ")
                End If

                If Me.joystickInner.GetCurrentState.AngularAccelerationX > threshold Then
                    retval.Add("aaX")
                End If
                If Me.joystickInner.GetCurrentState.AngularAccelerationX < -threshold Then
                    retval.Add("-aaX")
                End If

                If Me.joystickInner.GetCurrentState.AngularAccelerationY > threshold Then
                    retval.Add("aaY")
                End If
                If Me.joystickInner.GetCurrentState.AngularAccelerationY < -threshold Then
                    retval.Add("-aaY")
                End If

                If Me.joystickInner.GetCurrentState.AngularAccelerationZ > threshold Then
                    retval.Add("aaZ")
                End If
                If Me.joystickInner.GetCurrentState.AngularAccelerationZ < -threshold Then
                    retval.Add("-aaZ")
                End If

                If Me.joystickInner.GetCurrentState.AngularVelocityX > threshold Then
                    retval.Add("avX")
                End If
                If Me.joystickInner.GetCurrentState.AngularVelocityX < -threshold Then
                    retval.Add("-avX")
                End If

                If Me.joystickInner.GetCurrentState.AngularVelocityY > threshold Then
                    retval.Add("avY")
                End If
                If Me.joystickInner.GetCurrentState.AngularVelocityY < -threshold Then
                    retval.Add("-avY")
                End If

                If Me.joystickInner.GetCurrentState.AngularVelocityZ > threshold Then
                    retval.Add("avZ")
                End If
                If Me.joystickInner.GetCurrentState.AngularVelocityZ < -threshold Then
                    retval.Add("-avZ")
                End If

                If Me.joystickInner.GetCurrentState.ForceX > threshold Then
                    retval.Add("foX")
                End If
                If Me.joystickInner.GetCurrentState.ForceX < -threshold Then
                    retval.Add("-foX")
                End If

                If Me.joystickInner.GetCurrentState.ForceY > threshold Then
                    retval.Add("foY")
                End If
                If Me.joystickInner.GetCurrentState.ForceY < -threshold Then
                    retval.Add("-foY")
                End If

                If Me.joystickInner.GetCurrentState.ForceZ > threshold Then
                    retval.Add("foZ")
                End If
                If Me.joystickInner.GetCurrentState.ForceZ < -threshold Then
                    retval.Add("-foZ")
                End If

                'roX
                If Me.joystickInner.GetCurrentState.RotationX > threshold Then
                    retval.Add("roX")
                End If
                If Me.joystickInner.GetCurrentState.RotationX < -threshold Then
                    retval.Add("-roX")
                End If

                If Me.joystickInner.GetCurrentState.RotationY > threshold Then
                    retval.Add("roY")
                End If
                If Me.joystickInner.GetCurrentState.RotationY < -threshold Then
                    retval.Add("-roY")
                End If

                If Me.joystickInner.GetCurrentState.RotationZ > threshold Then
                    retval.Add("roZ")
                End If
                If Me.joystickInner.GetCurrentState.RotationZ < -threshold Then
                    retval.Add("-roZ")
                End If

                If Me.joystickInner.GetCurrentState.TorqueX > threshold Then
                    retval.Add("toX")
                End If
                If Me.joystickInner.GetCurrentState.TorqueX < -threshold Then
                    retval.Add("-toX")
                End If

                If Me.joystickInner.GetCurrentState.TorqueY > threshold Then
                    retval.Add("toY")
                End If
                If Me.joystickInner.GetCurrentState.TorqueY < -threshold Then
                    retval.Add("-toY")
                End If

                If Me.joystickInner.GetCurrentState.TorqueZ > threshold Then
                    retval.Add("toZ")
                End If
                If Me.joystickInner.GetCurrentState.TorqueZ < -threshold Then
                    retval.Add("-toZ")
                End If

                If Me.joystickInner.GetCurrentState.VelocityX > threshold Then
                    retval.Add("veX")
                End If
                If Me.joystickInner.GetCurrentState.VelocityX < -threshold Then
                    retval.Add("-veX")
                End If

                If Me.joystickInner.GetCurrentState.VelocityY > threshold Then
                    retval.Add("veY")
                End If
                If Me.joystickInner.GetCurrentState.VelocityY < -threshold Then
                    retval.Add("-veY")
                End If

                If Me.joystickInner.GetCurrentState.VelocityZ > threshold Then
                    retval.Add("veZ")
                End If
                If Me.joystickInner.GetCurrentState.VelocityZ < -threshold Then
                    retval.Add("-veZ")
                End If
            Catch ex As Exception
            End Try
        End If
        Return retval
    End Function


    ''' <summary>
    ''' Scans the whole list, without stopping at the first match, and returns True if any item
    ''' equals lookingFor under VB's late-bound = comparison.
    ''' </summary>
    Public Function isInList(ByVal theList As List(Of Object), ByVal lookingFor As Object) As Boolean
        Dim isFound As Boolean = False
        For Each item In theList
            If item = lookingFor Then
                isFound = True
            End If
        Next
        Return isFound
    End Function
    ''' <summary>
    ''' Creates a string of the numbers of the buttons that are down.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getButtonsDownString()
        ' No Try here, so with no device open this throws. Indices are joined with no separator,
        ' so buttons 1 and 3 held give "13".
        Dim buttons As Boolean() = Me.joystickInner.GetCurrentState.GetButtons
        Dim returnString As String = String.Empty
        For i = 0 To buttons.Length - 1
            If buttons(i) = True Then
                returnString &= i.ToString("0", System.Globalization.CultureInfo.CurrentCulture)
            End If
        Next
        Return returnString
    End Function
    ''' <summary>
    ''' Accepts any token from getButtonsAndAxiesDownList, such as a button index like "2", an axis
    ''' name like "-x" or a POV token, and reads the device afresh on each call.
    ''' </summary>
    Public Function isButtonDown(ByVal buttonNameToFind As String) As Boolean
        Dim retVal As Boolean = False
        If getButtonsAndAxiesDownList.Contains(buttonNameToFind) Then
            retVal = True
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Throws when no device is open.
    ''' </summary>
    Public Function buttonCount() As Integer
        Return Me.joystickInner.Capabilities.ButtonCount
    End Function

    ''' <summary>
    ''' Acquires and polls the device and stores its state in the state field. Returns False if any
    ''' of these steps reports failure or throws, or if no device is open.
    ''' </summary>
    Public Function isWorking() As Boolean
        Dim retVal As Boolean = True
        Try
            If joystickInner IsNot Nothing Then
                If joystickInner.Acquire().IsFailure Then
                    retVal = False
                End If

                If joystickInner.Poll().IsFailure Then
                    retVal = False
                End If

                state = joystickInner.GetCurrentState()
                ' SlimDX.Result.Last holds the result of the most recent SlimDX call, here
                ' GetCurrentState, which returns a state object rather than a Result.
                If SlimDX.Result.Last.IsFailure Then
                    retVal = False
                End If


            Else
                retVal = False
            End If
        Catch ex As Exception
            retVal = False
        End Try

        Return retVal
    End Function

    'this if found a move that is greater than the tolereance
    Public Function stickMoved(ByVal enableZ As Boolean) As Integer
        ' Returns 0 when X or Y is past movementTolerance, otherwise 1 when stick 1 is, otherwise
        ' -1. Stick 0 wins when both move, and enableZ only affects the stick 1 test.
        Dim retVal As Integer = -1
        If isMovement(enableZ, movementTolerance, 0) Then
            retVal = 0
        ElseIf isMovement(enableZ, movementTolerance, 1) Then
            retVal = 1
        End If
        Return retVal
    End Function

#Region "Save & Load"

    ''' <summary>
    ''' Applies each known child element in document order and ignores other names. A malformed GUID
    ''' is swallowed, but a non-numeric movementTolerance or mouseSpeed throws out of this method
    ''' and leaves later elements unread.
    ''' </summary>
    Public Sub loadSettingsFromXmlNode(ByVal XmlNode As XmlNode, ByVal handle As IntPtr)
        For Each Xe As XmlNode In XmlNode.ChildNodes
            Select Case Xe.Name
                Case "GUID"
                    Try
                        ' getJoystickSettingsXML writes name before GUID, so when CreateDevice
                        ' falls back to enumeration here it replaces the loaded name with the
                        ' opened device's port name.
                        CreateDevice(handle, New Guid(Xe.InnerText))
                    Catch ex As Exception
                    End Try
                Case "movementTolerance" 'DOUBLE
                    ' CDbl parses with the current culture, as & formatted it on save, so the
                    ' value round-trips only when saved and loaded under the same culture.
                    movementTolerance = CDbl(Xe.InnerText)
                Case "mouseSpeed"
                    mouseSpeed = CUInt(Xe.InnerText)
                Case "name"
                    name = Xe.InnerText
            End Select
        Next
    End Sub

    ''' <summary>
    ''' XmlResolver = Nothing stops external entities and DTDs from being fetched during Load. A
    ''' missing file only shows a message and loads nothing. A document without
    ''' joystickData leaves joystickNodeData Nothing.
    ''' </summary>
    Public Sub loadJoystickSettings(ByVal sFile As String, ByVal handle As IntPtr)
        Dim xmlFile As New XmlDocument
        xmlFile.XmlResolver = Nothing
        If Not IO.File.Exists(sFile) Then
            MsgBox("file doesn't exist" & sFile, MsgBoxStyle.OkOnly)
            Exit Sub
        End If
        ' The reader decodes the file as ISO-8859-1, whatever encoding its XML declaration names.
        Using reader As New IO.StreamReader(sFile, System.Text.Encoding.GetEncoding("iso-8859-1"))
            xmlFile.Load(reader)
        End Using
        ' Only the first joystickData element is used; its settings children are applied in order,
        ' so a later one overrides an earlier one.
        Dim j = xmlFile.GetElementsByTagName("joystickData")
        Dim joystickNodeData As XmlNode = j(0)
        If xmlFile.ChildNodes.Count > 0 Then
            For Each xN As XmlNode In joystickNodeData.ChildNodes
                If xN.Name = "settings" Then
                    loadSettingsFromXmlNode(xN, handle)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Wraps the settings fragment in the joystickData root that loadJoystickSettings looks for; no
    ''' XML declaration is written.
    ''' </summary>
    Public Sub saveJoystickSettings(ByVal sFile As String)
        Dim Content As String = String.Empty
        Content &= "<joystickData>"
        Content &= getJoystickSettingsXML()
        Content &= "</joystickData>"
        modStringManipulation.SaveTextToFile(Content, sFile, String.Empty)

    End Sub

    ''' <summary>
    ''' Children are written in the order name, GUID, movementTolerance, mouseSpeed; that order
    ''' matters on load because processing GUID can overwrite name.
    ''' </summary>
    Public Function getJoystickSettingsXML() As String
        Dim retVal As String = String.Empty
        retVal &= "<settings>"
        ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities so a name
        ' containing them stays well-formed; InnerText on load turns them back.
        retVal &= "<name>" & System.Security.SecurityElement.Escape(Me.name) & "</name>"
        Try ' probably nothing to run yet
            retVal &= "<GUID>" & Me.getGUID & "</GUID>"
        Catch ex As Exception

        End Try
        retVal &= "<movementTolerance>" & Me.movementTolerance & "</movementTolerance>"
        retVal &= "<mouseSpeed>" & Me.mouseSpeed & "</mouseSpeed>"
        retVal &= "</settings>"
        Return retVal
    End Function
#End Region

#End Region
End Class
