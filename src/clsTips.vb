''' <summary>
''' Module state is shared across the application; tips keeps every loaded line.
''' </summary>
Public Module clsTips
#Region "Variables"
    Public CurrentTip As Integer  '/// Current Displayed Tip
    Public tips As New Collection '/// Collection which holds all the tips in the file
    Public tip_file As String = "AnswerMe_tips"            '/// Contains Filename with tips to be loaded
    Public previoustip As String
#End Region
#Region "Functions/Subs"
    ''' <summary>
    ''' Gets a random tip, stores tip index in currenttip
    ''' </summary>
    ''' <returns>Returns a string, containing the tip</returns>
    ''' <remarks></remarks>
    Public Function GetNextTip() As String
        GetNextTip = String.Empty
        Try
            ' Rnd returns a value from 0 up to but not including 1, so the index runs from 1 to
            ' Count, matching the 1-based Collection. With no tips, the lookup fails and an empty
            ' string is returned.
            CurrentTip = Int(tips.Count * Rnd() + 1)
            GetNextTip = tips(CurrentTip)
        Catch EX As Exception
        End Try
    End Function
    ''' <summary>
    ''' Loads File to extract list of tips for display to user
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function loadTipsFile(ByRef sFile As String) As Boolean
        ' Lines are appended without clearing tips, so loading a file twice holds each tip twice.
        ' An empty name, a missing file or any error returns False.
        Dim intFileHandle As Short
        Dim tempString As String
        Try
            intFileHandle = FreeFile()
            If sFile = String.Empty Then : loadTipsFile = False : Exit Function
            ElseIf Dir(sFile) = String.Empty Then : loadTipsFile = False : Return False
            End If
            FileOpen(intFileHandle, sFile, OpenMode.Input)

            Do Until EOF(intFileHandle)
                tempString = LineInput(intFileHandle)
                tips.Add(tempString)
            Loop
            FileClose(intFileHandle)
            loadTipsFile = True
        Catch e1 As Exception

        End Try
    End Function
#End Region
End Module
