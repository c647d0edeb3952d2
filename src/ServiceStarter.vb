Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceProcess

Public Class ServiceStarter
    Inherits System.ServiceProcess.ServiceBase
    Private objService As PlazServiceInterface
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' InitializeComponent runs first, so the ServiceName argument overrides the name it sets; the
    ''' wrapped object then receives every start and stop request.
    ''' </summary>
    Public Sub New(ByVal Service As PlazServiceInterface, ByVal ServiceName As String)
        MyBase.New()
        InitializeComponent()
        objService = Service
        Me.ServiceName = ServiceName
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub InitializeComponent()
        ' 
        ' ServiceStarter
        ' 
        Me.ServiceName = "uberPlazService"
    End Sub
    ''' <summary>
    ''' The startup arguments are ignored, and the call goes straight to the wrapped object, so an
    ''' exception it throws is not caught here.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        objService.Start()
    End Sub

    Protected Overrides Sub OnStop()
        objService.Stop()
    End Sub
End Class
