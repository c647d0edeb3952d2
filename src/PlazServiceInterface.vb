''' <summary>
''' Contract for an object that ServiceStarter starts and stops with the service.
''' </summary>
Public Interface PlazServiceInterface
    Sub Start()
    Sub [Stop]()
End Interface
