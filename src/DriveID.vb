' Maps drive roots to a property value read through System.Management, and back again.
' getDriveSerial and getDriveLetter both cut a DriveInfo root such as "C:\" down to "C:" before
' calling DriveSN. DriveSN runs one management query per call. getDriveLetter scans fixed drives
' first and then all other drives, so a match on a fixed drive wins.
Imports System.IO
Imports System.Management
Public Class DriveID
    Public Shared Function DriveSN(DriveLetter As String) As String
        Using disk As New ManagementObject(String.Format(l._ln.DriveIDa, DriveLetter))
            Return disk.Properties(l._ln.DriveIDb).Value.ToString()
        End Using
    End Function
    Public Shared Function getDriveSerial(ByVal driveName As String) As String
        Dim oDrive As New DriveInfo(driveName)
        ' A drive that is not ready gives an empty string and no query is run.
        If (oDrive.IsReady) Then Return DriveSN(oDrive.Name.Substring(0, 2))
        Return String.Empty
    End Function
    Public Shared Function getDriveLetter(serial As String) As String
        ' Colons and backslashes are removed, so "AB12:" becomes "AB12". The comparison below also
        ' ignores case.
        If (serial.Contains(":")) Or (serial.Contains("\")) Then
            serial = serial.Replace(":", String.Empty)
            serial = serial.Replace("\", String.Empty)
        End If
        For Each oDrive As DriveInfo In DriveInfo.GetDrives
            If oDrive.DriveType = DriveType.Fixed Then
                If oDrive.IsReady Then
                    If DriveSN(oDrive.Name.Substring(0, 2)).ToLower = serial.ToLower Then
                        Return oDrive.Name
                    End If
                End If
            End If
        Next
        For Each oDrive As DriveInfo In DriveInfo.GetDrives
            If oDrive.DriveType <> DriveType.Fixed Then
                If oDrive.IsReady Then
                    If DriveSN(oDrive.Name.Substring(0, 2)).ToLower = serial.ToLower Then
                        Return oDrive.Name
                    End If
                End If
            End If
        Next
        ' No ready drive matched.
        Return String.Empty
    End Function
End Class
