Imports System.Net
Imports System.IO
Public Class Update
    Public Structure UpdateInformation
        Dim version As Int32
        Dim forced As Boolean
        Dim updateURL As String
    End Structure
    ''' <summary>
    ''' Reads key=value lines and matches keys without regard to case; unknown keys are ignored. For
    ''' example, "Version=12" and "forced=true" give version 12 and forced True, with updateURL left
    ''' Nothing. A version of -1 marks failure, both for an empty download and for a parse error.
    ''' </summary>
    Public Shared Function getUpdateInfo(ByVal curVersion As Int32, ByVal updateURL As String) As UpdateInformation
        Dim returnVal As New UpdateInformation
        Try
            Dim text As String = getWebJunk(updateURL)
            If Not (text = String.Empty) Then
                ' Null characters are removed before the text is split into lines.
                text = text.Replace(Chr(0), String.Empty)
                ' CRLF is listed before LF so that Windows line endings don't leave a stray
                ' carriage return on each value.
                For Each str As String In text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                    ' The limit of 2 keeps any further "=" inside the value, such as in a URL
                    ' query. A matching key with no "=" throws on tokens(1), and the error is
                    ' caught below.
                    Dim tokens As String() = str.Split(New Char() {"="c}, 2)
                    Select Case tokens(0).ToLower
                        Case "version"
                            returnVal.version = CInt(tokens(1))
                        Case "forced"
                            returnVal.forced = Convert.ToBoolean(tokens(1))
                        Case "updateurl"
                            returnVal.updateURL = tokens(1)
                    End Select
                Next
                Return returnVal
            End If
        Catch
            ' Fields read before the error keep their values, and only version is overwritten.
            returnVal.version = -1
            Return returnVal
        End Try
        returnVal.version = -1
        Return returnVal


    End Function
    ''' <summary>
    ''' Creates the destination folder first, because WebClient won't create it. Any error is
    ''' reported as False rather than thrown.
    ''' </summary>
    Public Shared Function DownloadFile(ByVal url As String, ByVal dest As String) As Boolean
        Try
            createTheDarnPath(Path.GetDirectoryName(dest))

            Dim theLoader As New WebClient()
            theLoader.DownloadFile(url, dest)
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function
    Private Shared Sub createTheDarnPath(ByVal path As String)
        'this just creates the path that file will go in.  It checks for each directory and creates it if it doesnt exist
        Dim run As Boolean = True
        Dim createString As String = String.Empty
        Do While run
            run = False
            ' Builds each prefix, trailing backslash included, and creates it if missing. For
            ' example, "C:\a\b" yields "C:\", then "C:\a\", then the final segment gives "C:\a\b".
            ' An empty path creates nothing.
            If InStr(path, "\") > 0 Then
                run = True
                createString = createString & path.Substring(0, InStr(path, "\"))
                path = path.Substring(InStr(path, "\"))
                If IO.Directory.Exists(createString) = False Then
                    System.IO.Directory.CreateDirectory(createString)
                End If
            Else
                createString = createString & path
                If createString <> String.Empty AndAlso IO.Directory.Exists(createString) = False Then
                    System.IO.Directory.CreateDirectory(createString)
                End If
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Every failure yields an empty string, which getUpdateInfo treats the same as an empty
    ''' response.
    ''' </summary>
    Private Shared Function getWebJunk(ByVal Url As String) As String
        Dim returnval As String = String.Empty
        Try

            Dim request As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
            Dim myResponse As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Using sr As New StreamReader(myResponse.GetResponseStream())
                returnval = sr.ReadToEnd()
            End Using
        Catch ex As Exception

        End Try
        Return returnval
    End Function
End Class
