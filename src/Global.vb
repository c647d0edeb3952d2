Imports System.Drawing

''' <summary>
''' State shared by Activation, frmRegister and the classes they call: the product being checked,
''' its key file, the registration dialog and the activation log.
''' </summary>
Public Module [Global]
    Public productName As String
    Public TrialProductID As Integer
    Public FullProductID As Integer
    ''' <summary>
    ''' The product id of the version being registered: TrialProductID or FullProductID.
    ''' </summary>
    Public productID As Integer
    Public BuyURL As String
    ''' <summary>
    ''' The activation servers, tried in order.
    ''' </summary>
    Public serverList As New List(Of ConnectionInfo)
    Public KeyFile As KeyFileType
    Public keyFileLoc As String
    Public _RegIcon As Icon
    Public RegBox As frmRegister
    Public appStart As Date
    Public ActivationInfo As ActInfo
    Public applog As IO.FileStream
    Public LogAvailable As Boolean
    Public frmSplash As Form
    Public IS_REG_NOW_APP As Boolean
    ''' <summary>
    ''' The key that SecureChannel protects messages with; the activation server holds it too.
    ''' </summary>
    Public PublicKey As String = "CoreClasses.SecureChannel"

    ''' <summary>
    ''' Writes a dated line to applog while LogAvailable; otherwise does nothing.
    ''' </summary>
    Public Sub ErrLog(ByVal message As String, ByVal category As String)
        If LogAvailable Then
            Dim line As Byte() = System.Text.Encoding.UTF8.GetBytes(Now.ToString() & " [" & category & "] " & message & vbCrLf)
            applog.Write(line, 0, line.Length)
            applog.Flush()
        End If
    End Sub
End Module
