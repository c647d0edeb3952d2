''' <summary>
''' Details of the running program.
''' </summary>
Public Module App
    ''' <summary>
    ''' The project name of the running program, taken from its entry assembly.
    ''' </summary>
    Public ReadOnly Property ProjectName() As String
        Get
            Return Reflection.Assembly.GetEntryAssembly().GetName().Name
        End Get
    End Property
End Module
