Imports System.Net.NetworkInformation

''' <summary>
''' This machine's details, as the activation requests send them.
''' </summary>
Public Class ActInfo
    ''' <summary>
    ''' An identifier of this machine, built from the values below.
    ''' </summary>
    Public UID As String
    ''' <summary>
    ''' The addresses of this machine's network adapters, loopback left out.
    ''' </summary>
    Public mac As String()
    Public osserial As String
    Public WindowsProductID As String
    Public OS As String
    Public RAM As String
    Public Language As String
    Public CPU As String
    Public CPUmaxSpeed As String
    Public Video As String
    ''' <summary>
    ''' Empty unless the program sets it.
    ''' </summary>
    Public Affiliate As String = String.Empty

    Public Sub New()
        Dim addresses As New List(Of String)
        For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            Dim address As String = adapter.GetPhysicalAddress().ToString()
            If adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback And address <> String.Empty Then addresses.Add(address)
        Next
        mac = addresses.ToArray()
        ' Windows keeps these in its registry; elsewhere they are empty.
        WindowsProductID = registryText("SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductId")
        osserial = WindowsProductID
        CPU = registryText("HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString")
        CPUmaxSpeed = registryText("HARDWARE\DESCRIPTION\System\CentralProcessor\0", "~MHz")
        OS = My.Computer.Info.OSFullName
        RAM = My.Computer.Info.TotalPhysicalMemory.ToString()
        Language = My.Computer.Info.InstalledUICulture.Name
        Video = Screen.PrimaryScreen.Bounds.Width & "x" & Screen.PrimaryScreen.Bounds.Height & "x" & Screen.PrimaryScreen.BitsPerPixel
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Dim hash As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(String.Join(".", mac) & osserial & CPU & OS & RAM))
            UID = BitConverter.ToString(hash).Replace("-", String.Empty)
        End Using
    End Sub

    Private Shared Function registryText(ByVal key As String, ByVal name As String) As String
        Return If(CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & key, name, Nothing)), String.Empty)
    End Function
End Class
