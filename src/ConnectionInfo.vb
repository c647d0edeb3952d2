''' <summary>
''' Holds a server address and port set by the constructor, plus a read-only path to a fixed
''' subfolder of the common application data folder.
''' </summary>
Public Class ConnectionInfo
    Public ReadOnly appData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Jallaza Development"
    Public serverAddress As String
    Public port As Integer

    Public Sub New(ByVal ServerAddress As String, ByVal port As Integer)
        Me.serverAddress = ServerAddress
        Me.port = port
    End Sub


End Class
