' STAND-IN for a device: the SlimDX DirectInput API, which no registry serves here. It holds
' only the members clsJoystickSlim calls, over virtual controllers that a caller attaches with
' VirtualController.Attach and whose axes, buttons and POV values it sets through State.

Namespace SlimDX

    ''' <summary>
    ''' The outcome of a device call. Last holds the outcome of the most recent one.
    ''' </summary>
    Public Structure Result
        Private failed As Boolean
        Private Shared lastResult As Result

        Public ReadOnly Property IsFailure() As Boolean
            Get
                Return failed
            End Get
        End Property

        Public Shared ReadOnly Property Last() As Result
            Get
                Return lastResult
            End Get
        End Property

        Friend Shared Function Record(ByVal success As Boolean) As Result
            lastResult = New Result With {.failed = Not success}
            Return lastResult
        End Function
    End Structure

End Namespace

Namespace SlimDX.DirectInput

    Public Enum DeviceClass
        GameController
    End Enum

    Public Enum DeviceEnumerationFlags
        AttachedOnly
    End Enum

    <Flags()> Public Enum CooperativeLevel
        Exclusive = 1
        Nonexclusive = 2
        Foreground = 4
        Background = 8
    End Enum

    <Flags()> Public Enum ObjectDeviceType
        Axis = 3
        Button = 12
        PointOfViewController = 16
    End Enum

    Public Class DirectInputException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' A controller plugged into the virtual device. State is what a Joystick opened on it reads.
    ''' </summary>
    Public Class VirtualController
        Private Shared ReadOnly attachedControllers As New List(Of VirtualController)
        Public ReadOnly InstanceGuid As Guid = Guid.NewGuid()
        Public ReadOnly Name As String
        Public ReadOnly State As JoystickState

        Private Sub New(ByVal name As String, ByVal buttonCount As Integer)
            Me.Name = name
            State = New JoystickState(buttonCount)
        End Sub

        Public Shared Function Attach(ByVal name As String, Optional ByVal buttonCount As Integer = 12) As VirtualController
            Dim controller As New VirtualController(name, buttonCount)
            SyncLock attachedControllers
                attachedControllers.Add(controller)
            End SyncLock
            Return controller
        End Function

        Public Sub Detach()
            SyncLock attachedControllers
                attachedControllers.Remove(Me)
            End SyncLock
        End Sub

        Friend Shared Function Attached() As List(Of VirtualController)
            SyncLock attachedControllers
                Return New List(Of VirtualController)(attachedControllers)
            End SyncLock
        End Function

        Friend ReadOnly Property IsAttached() As Boolean
            Get
                Return Attached.Contains(Me)
            End Get
        End Property
    End Class

    Public Class DeviceInstance
        Public ReadOnly InstanceGuid As Guid
        Public ReadOnly ProductName As String

        Friend Sub New(ByVal controller As VirtualController)
            InstanceGuid = controller.InstanceGuid
            ProductName = controller.Name
        End Sub
    End Class

    Public Class DirectInput
        ''' <summary>
        ''' In this stub, deviceClass and flags are ignored and every attached virtual controller is
        ''' listed, unlike DirectInput, which lists only devices of the requested class.
        ''' </summary>
        Public Function GetDevices(ByVal deviceClass As DeviceClass, ByVal flags As DeviceEnumerationFlags) As IList(Of DeviceInstance)
            Dim devices As New List(Of DeviceInstance)
            For Each controller As VirtualController In VirtualController.Attached
                devices.Add(New DeviceInstance(controller))
            Next
            Return devices
        End Function
    End Class

    Public Class DeviceObjectInstance
        Public ReadOnly ObjectType As ObjectDeviceType

        Friend Sub New(ByVal objectType As ObjectDeviceType)
            Me.ObjectType = objectType
        End Sub
    End Class

    ''' <summary>
    ''' The virtual axes report the values their caller sets, so a range is accepted as given.
    ''' </summary>
    Public Class ObjectProperties
        Public Sub SetRange(ByVal lowerBound As Integer, ByVal upperBound As Integer)
        End Sub
    End Class

    Public Class DeviceProperties
        Public ReadOnly PortDisplayName As String

        Friend Sub New(ByVal portDisplayName As String)
            Me.PortDisplayName = portDisplayName
        End Sub
    End Class

    Public Class Capabilities
        Public ReadOnly ButtonCount As Integer

        Friend Sub New(ByVal buttonCount As Integer)
            Me.ButtonCount = buttonCount
        End Sub
    End Class

    ''' <summary>
    ''' One controller's input at one moment. Buttons and PointOfViewControllers (hundredths of a
    ''' degree, -1 when centred) are set by the caller of a virtual controller.
    ''' </summary>
    Public Class JoystickState
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Z As Integer
        Public Property RotationX As Integer
        Public Property RotationY As Integer
        Public Property RotationZ As Integer
        Public Property AccelerationX As Integer
        Public Property AccelerationY As Integer
        Public Property AccelerationZ As Integer
        Public Property AngularAccelerationX As Integer
        Public Property AngularAccelerationY As Integer
        Public Property AngularAccelerationZ As Integer
        Public Property AngularVelocityX As Integer
        Public Property AngularVelocityY As Integer
        Public Property AngularVelocityZ As Integer
        Public Property ForceX As Integer
        Public Property ForceY As Integer
        Public Property ForceZ As Integer
        Public Property TorqueX As Integer
        Public Property TorqueY As Integer
        Public Property TorqueZ As Integer
        Public Property VelocityX As Integer
        Public Property VelocityY As Integer
        Public Property VelocityZ As Integer
        Public Buttons() As Boolean
        Public PointOfViewControllers() As Integer = {-1, -1, -1, -1}

        Public Sub New()
            Me.New(128)
        End Sub

        Friend Sub New(ByVal buttonCount As Integer)
            ReDim Buttons(buttonCount - 1)
        End Sub

        Public Function GetButtons() As Boolean()
            Return CType(Buttons.Clone(), Boolean())
        End Function

        Public Function GetPointOfViewControllers() As Integer()
            Return CType(PointOfViewControllers.Clone(), Integer())
        End Function

        Friend Function Copy() As JoystickState
            Dim snapshot As JoystickState = CType(MemberwiseClone(), JoystickState)
            snapshot.Buttons = GetButtons()
            snapshot.PointOfViewControllers = GetPointOfViewControllers()
            Return snapshot
        End Function
    End Class

    Public Class Joystick
        Implements IDisposable
        Private ReadOnly controller As VirtualController
        Public ReadOnly Properties As DeviceProperties
        Public ReadOnly Capabilities As Capabilities

        Public Sub New(ByVal directInput As DirectInput, ByVal instanceGuid As Guid)
            controller = VirtualController.Attached.Find(Function(c) c.InstanceGuid = instanceGuid)
            If controller Is Nothing Then
                Result.Record(False)
                Throw New DirectInputException("No attached controller has the instance " & instanceGuid.ToString())
            End If
            Properties = New DeviceProperties(controller.Name)
            Capabilities = New Capabilities(controller.State.Buttons.Length)
        End Sub

        ''' <summary>
        ''' In this stub, handle and level are ignored and success is always recorded, whereas
        ''' DirectInput checks the window handle and the level combination and can fail.
        ''' </summary>
        Public Function SetCooperativeLevel(ByVal handle As IntPtr, ByVal level As CooperativeLevel) As Result
            Return Result.Record(True)
        End Function

        ''' <summary>
        ''' Whatever the controller, this stub always lists six axes, then one object per button and
        ''' one per POV slot (four by default), while a real device reports the objects it actually
        ''' has.
        ''' </summary>
        Public Function GetObjects() As IList(Of DeviceObjectInstance)
            Dim objects As New List(Of DeviceObjectInstance)
            For axis As Integer = 1 To 6
                objects.Add(New DeviceObjectInstance(ObjectDeviceType.Axis))
            Next
            For button As Integer = 1 To Capabilities.ButtonCount
                objects.Add(New DeviceObjectInstance(ObjectDeviceType.Button))
            Next
            For Each pov As Integer In controller.State.PointOfViewControllers
                objects.Add(New DeviceObjectInstance(ObjectDeviceType.PointOfViewController))
            Next
            Return objects
        End Function

        ''' <summary>
        ''' In this stub, objectId is ignored and the returned properties change nothing, whereas in
        ''' SlimDX they act on that object of the device.
        ''' </summary>
        Public Function GetObjectPropertiesById(ByVal objectId As Integer) As ObjectProperties
            Return New ObjectProperties
        End Function

        Public Function Acquire() As Result
            Return Result.Record(controller.IsAttached)
        End Function

        Public Function Poll() As Result
            Return Result.Record(controller.IsAttached)
        End Function

        Public Function Unacquire() As Result
            Return Result.Record(True)
        End Function

        Public Function GetCurrentState() As JoystickState
            If Not Result.Record(controller.IsAttached).IsFailure Then Return controller.State.Copy()
            Throw New DirectInputException("The controller " & controller.Name & " is no longer attached.")
        End Function

        ''' <summary>
        ''' In this stub, Dispose releases nothing, unlike SlimDX, where it frees the underlying
        ''' DirectInput device.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
