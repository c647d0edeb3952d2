' Module-level helpers for reading and writing text files, a first-run marker file and nested
' folders. GetFileContents rethrows any read error as an ApplicationException that carries only
' the message. SaveTextToFile instead reports failure through its False result and ErrInfo.
Imports System.IO
Imports System.Text

Module fileManipulation
    Public Function GetFileContents _
     (ByVal FullPath As String, _
      Optional ByRef ErrInfo As String = Nothing) As String

        Dim strContents As String

        Try

            Using objReader As New StreamReader(FullPath)
                strContents = objReader.ReadToEnd()
            End Using
            Return strContents

        Catch Ex As Exception
            Throw New ApplicationException(Ex.Message)

        End Try

    End Function
    Public Function SaveTextToFile _
     (ByVal strData As String, _
      ByVal FullPath As String, _
      Optional ByRef ErrInfo As String = "") As Boolean



        Dim bAns As Boolean = False
        Try
            ' Append is False, so an existing file is replaced. The encoding is looked up by a
            ' name held outside this module.
            Using objReader As New StreamWriter(FullPath, False, System.Text.Encoding.GetEncoding(l._ln.ASCII)) 'added value to allow ItemplateData to be processed correctly.
                objReader.Write(strData)
            End Using
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try

        Return bAns


    End Function

    ''' <summary>
    ''' Returns True only once, because the marker file next to the application is deleted as soon
    ''' as it is found. Later calls return False until the file exists again.
    ''' </summary>
    Public Function isFirstTime(ByVal theFileToDelete As String) As Boolean
        Dim fiFirstTime As New IO.FileInfo(My.Application.Info.DirectoryPath & l._ln.jNFirstCache)
        If fiFirstTime.Exists = True Then
            isFirstTime = True
            fiFirstTime.Delete()
        Else
            isFirstTime = False
        End If
    End Function

    Function CreateDirectoryRecursive(ByVal path As String) As Boolean
        Dim pathElements() As String = path.Split(New Char() {"\"c})
        ' The first element, such as "C:" in "C:\a\b", is assumed to exist. Each later level is
        ' added and created if absent. A failed MkDir returns False and leaves the levels already
        ' made in place.
        Dim pathSoFar As String = pathElements(0)
        For index As Integer = 1 To pathElements.Length - 1
            pathSoFar &= "\" & pathElements(index)
            If Not Directory.Exists(pathSoFar) Then
                Try
                    MkDir(pathSoFar)
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next
        Return True
    End Function


End Module
