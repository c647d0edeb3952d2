Imports System.Reflection

''' <summary>
''' Checks that ServiceStarter passes the service host's start and stop calls on to the
''' PlazServiceInterface it wraps, using a recording stub in place of a real service.
''' </summary>
Public Class ServiceStarterTests
    Private Class RecordingService
        Implements PlazServiceInterface
        ''' <summary>
        ''' The recorded calls let the test check that Start and Stop each arrived once, in that
        ''' order.
        ''' </summary>
        Public ReadOnly Calls As New List(Of String)
        Public Sub Start() Implements PlazServiceInterface.Start
            Calls.Add("Start")
        End Sub
        Public Sub [Stop]() Implements PlazServiceInterface.Stop
            Calls.Add("Stop")
        End Sub
    End Class

    ''' <summary>
    ''' The service host calls OnStart and OnStop; here the test calls them as the host would.
    ''' </summary>
    <Fact>
    Public Sub StartAndStopReachTheCallersService()
        Dim service As New RecordingService
        Using starter As New ServiceStarter(service, "CoreClassesTestService")
            Assert.Equal("CoreClassesTestService", starter.ServiceName)
            ' OnStart and OnStop are protected, so reflection invokes them. OnStart takes the
            ' start arguments array, which is empty here.
            GetType(ServiceStarter).GetMethod("OnStart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(starter, New Object() {New String() {}})
            GetType(ServiceStarter).GetMethod("OnStop", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(starter, Nothing)
        End Using
        Assert.Equal({"Start", "Stop"}, service.Calls)
    End Sub
End Class
