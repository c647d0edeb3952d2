Option Strict On
Imports System.Text
Imports System.Windows.Forms
Public Module modStringManipulation
    ''' <summary>
    ''' Mid is 1-based, so ("abcdef", 3, "cd") compares "cd" and returns True. Near the end, Mid
    ''' returns fewer characters, so the match fails.
    ''' </summary>
    Public Function containsLeftMatch(ByVal theString As String, ByVal startingPoint As Long, ByVal searchingFor As String) As Boolean
        Dim startLetters As String = Mid(theString, CInt(startingPoint), searchingFor.Length)
        Return startLetters = searchingFor
    End Function
    ''' <summary>
    ''' Strips line feeds, carriage returns, tabs and the listed space characters from both ends.
    ''' The ByRef argument is changed as well as returned, and an empty or all-whitespace string
    ''' ends as empty.
    ''' </summary>
    Public Function TrimAM(ByRef theString As String) As String
        Dim strLeft As String
        Dim strRight As String
        strLeft = Left(theString, 1)
        strRight = Right(theString, 1)

        Do While strLeft = vbLf Or strLeft = vbCr Or strLeft = vbTab Or strLeft = " " Or strLeft = " " Or strLeft = " " Or strLeft = " " Or strLeft = " "
            theString = Mid(theString, 2)
            strLeft = Left(theString, 1)
        Loop
        ' This is re-read because the first loop may have shortened the string.
        strRight = Right(theString, 1)

        Do While strRight = vbLf Or strRight = vbCr Or strRight = vbTab Or strRight = " " Or strRight = " " Or strRight = " " Or strRight = " " Or strRight = " "
            theString = Left(theString, Len(theString) - 1)
            strRight = Right(theString, 1)
        Loop

        Return theString
    End Function
    ''' <summary>
    ''' Overwrites the file in ISO-8859-1, so characters outside that code page aren't kept. On
    ''' failure it returns False and puts the exception message in ErrInfo.
    ''' </summary>
    Public Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Try
            Using objReader As New IO.StreamWriter(FullPath, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
                objReader.Write(strData)
            End Using
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message

        End Try
        Return bAns
    End Function
    ''' <summary>
    ''' Produces little-endian bytes, so &amp;H01020304 gives {4,3,2,1} and -1 gives
    ''' {255,255,255,255}. The top-byte mask is a Long, which keeps the shifted value within 0 to
    ''' 255.
    ''' </summary>
    Public Function integerToByteArraySlower(ByVal theInt As Integer) As Byte()
        Dim theArray(3) As Byte
        theArray(0) = CByte(theInt And 255)

        theArray(1) = CByte((theInt And 65280) >> 8)
        theArray(2) = CByte((theInt And 16711680) >> 16)
        theArray(3) = CByte((theInt And &HFF000000&) >> 24)

        Return theArray
    End Function
    ''' <summary>
    ''' The caller's array is replaced with a new four-byte array in the machine's byte order.
    ''' </summary>
    Public Sub integerToByteArray(ByVal theInt As Integer, ByRef theBytes() As Byte)
        theBytes = BitConverter.GetBytes(theInt)
    End Sub
    ''' <summary>
    ''' Bytes above 127 aren't ASCII and decode as "?".
    ''' </summary>
    Public Function byteArrayToString(ByRef theBytes As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(theBytes)
    End Function
    ''' <summary>
    ''' The RichTextBox converts the RTF markup to plain text. On any error, the caller receives the
    ''' fixed message in place of file content.
    ''' </summary>
    Public Function readRtfToString(ByVal path As String) As String
        Try
            Using rText As New RichTextBox()
                rText.Rtf = IO.File.ReadAllText(path)
                Return rText.Text
            End Using
        Catch ex As Exception
            Return "There was an error backing up the game file.  Your content will still upload.  You will need to fix the problems with your drive.  If your progress file is not on a local drive, you should keep a copy on a local drive."
        End Try
    End Function
    ''' <summary>
    ''' Returns the index of the last match as a boxed Long, or -1 if none is found. The scan
    ''' doesn't stop early, so for {"a","B","b"} and "b" with case folding it returns 2.
    ''' </summary>
    Public Function findStringIn2Dstring(ByVal theString As String(), ByVal stringToFind As String, ByVal convertToUpper As Boolean) As Object
        Dim i As Long = -1
        Dim curElt As Long = 0
        If convertToUpper Then
            For Each str As String In theString
                If stringToFind.ToUpper = str.ToUpper Then
                    i = curElt
                End If
                curElt += 1
            Next
        Else
            For Each str As String In theString
                If stringToFind = str Then
                    i = curElt
                End If
                curElt += 1
            Next
        End If
        Return i
    End Function
End Module
