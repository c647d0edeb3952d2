Imports SlimDX.DirectInput

''' <summary>
''' Exercises clsJoystickSlim against VirtualController, which attaches a fake DirectInput device
''' whose State the tests set directly. Each test attaches its pads first, binds the joystick
''' through CreateDevice or loadJoystickSettings, then reads tokens and movement back, and detaches
''' in Finally so later tests see no leftover devices. A token is a string: a button index, an axis
''' name with a leading minus for the negative direction, or a POV direction.
''' </summary>
Public Class JoystickTests
    <Fact>
    Public Sub CreateDeviceReadsTheAttachedControllersTokens()
        Dim pad As VirtualController = VirtualController.Attach("Test Pad")
        Try
            Dim joystick As New clsJoystickSlim
            ' No GUID is passed, so CreateDevice binds to the controller attached above.
            joystick.CreateDevice(IntPtr.Zero)
            Assert.Equal(pad.InstanceGuid.ToString(), joystick.getGUID())
            Assert.Equal("Test Pad", joystick.name)
            Assert.Empty(joystick.getButtonsAndAxiesDownList())

            pad.State.Buttons(3) = True
            pad.State.X = 600
            pad.State.RotationY = -600
            pad.State.PointOfViewControllers(0) = 9000
            ' The POV value is in hundredths of a degree, so 9000 is 90 degrees, which reads as
            ' right. Each of these inputs counts as pushed, and the tokens come back in the order
            ' button, axis, POV.
            Assert.Equal({"3", "x", "-roY", "POVright"}, joystick.getButtonsAndAxiesDownList())
            Assert.True(joystick.isButtonDown("x"))
            ' X is pushed to +600, so only the positive token "x" matches.
            Assert.False(joystick.isButtonDown("-x"))

            Dim down As New List(Of String) From {"3", "x", "-roY", "POVright"}
            pad.State.Buttons(3) = False
            pad.State.Buttons(5) = True
            ' The current tokens are compared with down. Button 3, now released, is returned. With
            ' both flags true, down is also updated in place: "3" is dropped and the newly pressed
            ' "5" is added at the end.
            Assert.Equal({"3"}, joystick.getButtonsAndAxiesPressedList(down, True, True))
            Assert.Equal({"x", "-roY", "POVright", "5"}, down)
        Finally
            pad.Detach()
        End Try
    End Sub

    <Fact>
    Public Sub MovementFollowsTheSticks()
        Dim pad As VirtualController = VirtualController.Attach("Test Pad")
        Try
            Dim joystick As New clsJoystickSlim
            joystick.CreateDevice(IntPtr.Zero)
            ' Z only counts as movement when True is passed, so True also takes the second stick
            ' into account.
            Assert.False(joystick.isMovement(True))
            pad.State.Z = 600
            Assert.False(joystick.isMovement(False))
            Assert.True(joystick.isMovement(True))
            pad.State.Z = 0

            pad.State.Y = -1000
            ' A Y of -1000 counts as movement with the extra arguments -555 and 0.
            ' movementDirection(0) then gives 90 degrees, compared to one decimal place.
            Assert.True(joystick.isMovement(False, -555, 0))
            Assert.Equal(90, joystick.movementDirection(0), 1)

            ' Stick 1 reports whichever of its two pairs is pushed further.
            pad.State.RotationX = 1000
            ' RotationX at 1000 is pushed further than RotationZ at -400, so RotationX alone sets
            ' the direction, and positive x is reported as 360 rather than 0.
            pad.State.RotationZ = -400
            Assert.Equal(360, joystick.movementDirection(1), 1)
            pad.State.RotationX = 0
            ' Only RotationZ at -400 is now off centre, and it gives 90 degrees.
            Assert.Equal(90, joystick.movementDirection(1), 1)
        Finally
            pad.Detach()
        End Try
    End Sub

    <Fact>
    Public Sub SavedSettingsLoadBackOntoTheSameController()
        Dim pad As VirtualController = VirtualController.Attach("Saved Pad")
        ' A second pad is attached so that loading must find the saved GUID rather than take
        ' whichever device comes first.
        Dim other As VirtualController = VirtualController.Attach("Other Pad")
        Try
            Dim first As New clsJoystickSlim
            first.CreateDevice(IntPtr.Zero, pad.InstanceGuid)
            first.name = "Saved Pad"
            first.movementTolerance = 250
            first.mouseSpeed = 75
            Dim path As String = TempFile("joystick.xml")
            first.saveJoystickSettings(path)

            Dim second As New clsJoystickSlim
            second.loadJoystickSettings(path, IntPtr.Zero)
            Assert.Equal(pad.InstanceGuid.ToString(), second.getGUID())
            Assert.Equal("Saved Pad", second.name)
            Assert.Equal(250.0, second.movementTolerance)
            Assert.Equal(75UI, second.mouseSpeed)
            pad.State.Buttons(0) = True
            ' Loading rebinds by the stored GUID, so button 0 on the saved pad, not on the other
            ' one, must read as down.
            Assert.True(second.isButtonDown("0"))

            ' A missing file is only reported, and the settings stay as they were.
            Dim answered As Func(Of Integer) = AnswerMessages(DialogResult.OK)
            second.loadJoystickSettings(TempFile("no-such-joystick.xml"), IntPtr.Zero)
            ' The report of the missing file is a modal message box, so the answerer had to be
            ' running before the call.
            Assert.Equal(1, answered())
            Assert.Equal("Saved Pad", second.name)
        Finally
            pad.Detach()
            other.Detach()
        End Try
    End Sub

    <Fact>
    Public Sub WithNothingAttachedThereIsNoDeviceAndNoTokens()
        Dim joystick As New clsJoystickSlim
        ' A random GUID matches no attached device, so joystickInner stays Nothing, and every
        ' later query must cope with that instead of throwing.
        joystick.CreateDevice(IntPtr.Zero, Guid.NewGuid())
        Assert.Null(joystick.joystickInner)
        Assert.Empty(joystick.getButtonsAndAxiesDownList())
        Assert.Null(joystick.getButtons())
        Assert.False(joystick.isMovement(True))
    End Sub
End Class
