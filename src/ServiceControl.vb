Imports System.ServiceProcess

Public Class ServiceControl
    Public Function StartService(ByVal strSvcname As String) As Boolean
        'Set controller to the service sent to the procedure.
        Dim svcController As New ServiceController(strSvcname)

        Try
            If svcController.Status.Equals(ServiceControllerStatus.Paused) Then
                'If the service is paused, continue it.
                svcController.[Continue]()
                svcController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            Else
                'If the service is stopped, start it.
                svcController.Start()
                svcController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End If

            Return True
        Catch ex As Exception
            'There were problems starting the service. Either because
            'Windows could not find the service, or it simply did not
            'start.
            Return False

        Finally
            'No matter what, close the service controller.
            svcController.Close()
        End Try
    End Function

    Public Function ServiceIsInstalled(ByVal ServiceName As String) As Boolean
        Dim ServiceFound As Boolean = False
        For Each svcDisplay As ServiceController In ServiceController.GetServices()
            If svcDisplay.DisplayName = ServiceName Then
                ServiceFound = True
                Exit For
            End If
        Next
        Return ServiceFound
    End Function
End Class
