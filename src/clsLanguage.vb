' Translates the text of Windows Forms controls and their tooltips word by word, using a shared
' list of question entries read from a tab-indented, tag-delimited language file. On first use,
' translateLanguage fills that list through loadTranslationMatrix, which cuts entries out of the
' file text with extractText, and then walks the control tree in translateControl. Each text goes
' through findBestTranslation, which tries a case-insensitive whole-word match for each
' space-separated word, falls back to letter and non-letter runs, and rejoins the result in
' sentence case. dirtyString and TrimEX then tidy the text, and fixRTL sets right-to-left layout
' when the result holds characters from the listed scripts.
Imports System
Imports System.Collections
Imports Microsoft.Win32
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Data
Imports System.ServiceProcess
Public Class clsLanguage

#Region "Language"

    ''' <summary>
    ''' Shared by every instance and filled on first use by translateLanguage;
    ''' findWholeWordTranslation reads this field directly, so lookups use it even when another list
    ''' is passed to findBestTranslation.
    ''' </summary>
    Public Shared translationMatrix As System.Collections.Generic.List(Of CoreClasses.question) = New List(Of question)
    ''' <summary>
    ''' Used both as the path of the language file handed to loadTranslationMatrix and as the name
    ''' compared with "English" to decide whether translation runs.
    ''' </summary>
    Public language As String

    ''' <summary>
    ''' Removes useless characters 
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TrimEX(ByVal str As String) As String
        ' Removes spaces, tabs, carriage returns, line feeds, vertical tabs, Chr(23) and null
        ' characters from both ends only; inner occurrences stay.
        TrimEX = str.Trim(ChrW(32), ChrW(9), ChrW(13), ChrW(13), ChrW(10), ChrW(11), ChrW(23), ChrW(0))
    End Function
    ''' <summary>
    ''' Loads Language File into string 
    ''' </summary>
    ''' <param name="languageFile"></param>
    ''' <param name="translationMatrix"></param>
    ''' <remarks></remarks>
    Public Sub loadTranslationMatrix(ByVal languageFile As String, ByRef translationMatrix As System.Collections.Generic.List(Of CoreClasses.question))
        ' A runtime error, such as a failed CLng on a missing count tag, resumes at the next
        ' statement, so a bad file gives a partial list instead of an exception.
        On Error Resume Next
        ' The parameter is ByRef, so the caller's variable is replaced by this new list and
        ' earlier entries are dropped even when the file does not exist.
        translationMatrix = New List(Of question)
        ' dc indexes the entry added in the current pass; every pass adds one entry, including the
        ' last pass that finds no further phrase.
        Dim dc As Long
        Dim bDone As Boolean
        If System.IO.File.Exists(languageFile) Then
            Dim txt As String = GetFileContents(languageFile)
            Dim questionCount As Long = CLng(extractText(txt, Chr(9) & "<questions>", "</questions>"))
            ' The count checked at the end comes from the questions tag carrying
            ' additionalStrings="0"; if that tag is absent the conversion fails and numQuestions
            ' stays 0.
            Dim numQuestions As Long = CLng(extractText(txt, Chr(9) & "<questions additionalStrings=" & Chr(34) & "0" & Chr(34) & ">", "</questions>"))
            Dim curPos As Integer
            Dim LastCurpos As Integer
            Dim declarationBegin As Long
            Dim bodyStart As Long
            While bDone = False
                ' Searches for a phrase tag from LastCurpos and puts its 1-based position in
                ' curPos, or -1 when none is found; the extracted text itself is discarded.
                extractText(txt, Chr(9) & Chr(9) & "<phrase>", Chr(9) & Chr(9) & "</phrase>", curPos, LastCurpos)

                translationMatrix.Add(New question)
                ' Only a phrase found beyond the last processed position fills the entry;
                ' otherwise the loop ends and the entry just added stays empty.
                If curPos > LastCurpos Then

                    LastCurpos = curPos
                    ' Fields come from the first matching tags at or after the phrase position;
                    ' the last argument is an expression, so the position extractText reports is
                    ' thrown away.
                    translationMatrix(dc).question = extractText(txt, Chr(9) & Chr(9) & "<phrase>", Chr(9) & Chr(9) & "</phrase>", LastCurpos, LastCurpos + 0)
                    translationMatrix(dc).answer = extractText(txt, Chr(9) & Chr(9) & "<translation>", Chr(9) & Chr(9) & "</translation>", LastCurpos, LastCurpos + 0)
                    ' CShort throws on a missing or non-numeric count, and On Error Resume Next
                    ' then leaves the field at its default.
                    translationMatrix(dc).timesRight = CShort(extractText(txt, Chr(9) & Chr(9) & "<timesRight>", Chr(9) & Chr(9) & "</timesRight>", LastCurpos, LastCurpos + 0))
                    translationMatrix(dc).timesWrong = CShort(extractText(txt, Chr(9) & Chr(9) & "<timesWrong>", Chr(9) & Chr(9) & "</timesWrong>", LastCurpos, LastCurpos + 0))
                    curPos = LastCurpos
                    declarationBegin = InStr(LastCurpos, txt, Chr(9) & Chr(9) & "<phrase>")
                    bodyStart = InStr(LastCurpos, txt, Chr(9) & Chr(9) & "<distractors>")

                    ' Distractors belong to this entry only when their tag comes before the next
                    ' phrase tag, or when no later phrase exists and declarationBegin is 0.
                    If bodyStart < declarationBegin Or declarationBegin = 0 Then
                        ' The opening tag is put back in front of the body, so an empty body
                        ' equals the bare tag and is stored as an empty string below.
                        translationMatrix(dc).distractors = Chr(9) & Chr(9) & "<distractors>" & extractText(txt, Chr(9) & Chr(9) & "<distractors>", Chr(9) & Chr(9) & "</distractors>", LastCurpos, LastCurpos + 0)
                        If translationMatrix(dc).distractors = Chr(9) & Chr(9) & "<distractors>" Then
                            translationMatrix(dc).distractors = String.Empty
                        End If
                    End If
                    LastCurpos = curPos
                Else
                    bDone = True
                End If
                dc += 1
            End While
            ' Drops the final pass that found no phrase from the count; a file with no phrase tags
            ' ends with dc = 0.
            dc -= 1
            If dc <> numQuestions Then
                ' A mismatch only shows a message box; whatever was loaded is kept.
                MsgBox("Expected: " & numQuestions & " Questions, Loaded " & dc)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Extracts text in between xml style headers
    ''' </summary>
    ''' <param name="TextToSearch">TextToSearch, Text to be retrieved from</param>
    ''' <param name="headerText">headerText, Starting delimiter to start extracting the text</param>
    ''' <param name="after">after, Final delimiter to stop extracting text</param>
    ''' <param name="positionFound"></param>
    ''' <param name="startPos"></param>
    ''' <returns>Returns a string</returns>
    ''' <remarks></remarks>
    Function extractText(ByRef TextToSearch As String, ByRef headerText As String, Optional ByRef after As String = Nothing, Optional ByRef positionFound As Integer = Nothing, Optional ByRef startPos As Integer = Nothing) As String
        Dim header As Integer
        Dim till As Integer

        ' Results start as -1 and an empty string, so a miss is visible in positionFound; a
        ' negative startPos returns them unchanged.
        positionFound = -1
        extractText = String.Empty
        If startPos > -1 Then
            ' InStr positions are 1-based and 0 means not found, so a startPos of 0, the default,
            ' searches from the start.
            If startPos > 0 Then
                header = InStr(startPos, TextToSearch, headerText)
            Else
                header = InStr(TextToSearch, headerText)
            End If
            If header > 0 Then positionFound = header
            ' The closing delimiter is searched from the header position; for "<x>" and "</x>" in
            ' "ab<x>hi</x>", header is 3 and till is 8.
            If header > 0 Then till = InStr(header, TextToSearch, after)
            ' An empty or omitted closing delimiter returns everything after the header.
            If after = String.Empty Then
                extractText = Mid(TextToSearch, (header + Len(headerText)))
            ElseIf header > 0 And (till - header - Len(headerText)) > 0 Then
                extractText = Mid(TextToSearch, header + Len(headerText), (till - header - Len(headerText)))
            End If
        End If

    End Function

    Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = Nothing) As String

        ' Opens a file and returns it as a string

        Dim strContents As String = String.Empty

        Try
            Using objReader As New System.IO.StreamReader(FullPath)
                strContents = objReader.ReadToEnd()
            End Using
        Catch Ex As Exception
            ' Any read failure is rethrown as an ApplicationException that carries only the
            ' original message.
            Throw New ApplicationException(Ex.Message)
        End Try
        Return strContents

    End Function
    ''' <summary>
    ''' Loads Language File in to coreclasses.clslanguage.translationmatrix
    ''' </summary>
    ''' <param name="controlToTranslate">Form to translate</param>
    ''' <remarks></remarks>
    Sub translateLanguage(ByRef controlToTranslate As Control, Optional theToolTip As ToolTip = Nothing)
        Try
            ' Loads only while the shared list is empty; later calls reuse it whatever language is
            ' then set.
            If translationMatrix.Count <= 0 Then
                loadTranslationMatrix(language, translationMatrix)
            End If

            ' English or a blank language leaves the controls untouched, and any exception from
            ' loading or translating is swallowed.
            If language <> "English" And language.Trim <> String.Empty Then
                translateControl(translationMatrix, controlToTranslate, theToolTip)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Translates a control to a language
    ''' </summary>
    ''' <param name="translationMatrix"></param>
    ''' <param name="formToTranslate"></param>
    ''' <returns>Returns Control</returns>
    ''' <remarks></remarks>
    Function translateControl(ByRef translationMatrix As System.Collections.Generic.List(Of CoreClasses.question), ByVal formToTranslate As System.Windows.Forms.Control, ByVal theToolTip As ToolTip) As Control
        ' newc starts as the container and ends as the last child visited, which is what gets
        ' returned; with no children the container itself is returned.
        Dim newc As Control = formToTranslate

        For Each newc In formToTranslate.Controls
            ' Descendants are translated before each control's own text, depth first.
            If newc.Controls.Count > 0 Then
                translateControl(translationMatrix, newc, theToolTip)
            End If
            ' Each control has its own Try, so one failing control does not stop its siblings.
            Try
                ' The text is translated, passed through dirtyString, then trimmed; fixRTL comes
                ' after so the direction is chosen from the translated text.
                newc.Text = TrimEX(dirtyString(findBestTranslation(newc.Text, translationMatrix)))
                fixRTL(newc)

                If theToolTip IsNot Nothing Then
                    Dim tipText As String = theToolTip.GetToolTip(newc)
                    tipText = TrimEX(dirtyString(findBestTranslation(tipText, translationMatrix)))
                    ' findBestTranslation of an empty tip returns an empty string, and this check
                    ' leaves such tooltips unchanged.
                    If tipText <> String.Empty Then
                        theToolTip.SetToolTip(newc, tipText)
                    End If

                End If
            Catch EX2 As Exception
            End Try
        Next
        ' Only a Form gets its caption and tooltip translated; here the tooltip is set even when
        ' empty, and a Nothing tooltip throws into the empty Catch after the caption is already
        ' done.
        If TypeOf formToTranslate Is Form Then
            Try

                formToTranslate.Text = TrimEX(dirtyString(findBestTranslation(formToTranslate.Text, translationMatrix)))

                Dim tipText As String = theToolTip.GetToolTip(formToTranslate)
                tipText = TrimEX(dirtyString(findBestTranslation(tipText, translationMatrix)))
                theToolTip.SetToolTip(formToTranslate, tipText)
            Catch EX2 As Exception

            End Try
        End If
        Return newc
    End Function
    ''' <summary>
    ''' Fixes Right-to-Left issue with part of the interface that
    ''' does not contain any new lines.
    ''' </summary>
    ''' <param name="theString">String</param>
    ''' <param name="codeSafe">Optional, code safe
    ''' removes certain letters from sentence
    ''' </param>
    ''' <remarks></remarks>
    Public Function dirtyString(ByRef theString As String, Optional ByRef codeSafe As Boolean = False) As String
        dirtyString = theString
        ' Unless codeSafe is set, carriage returns become spaces so the text stays on one line,
        ' and four other codes are remapped.
        If codeSafe = False Then
            dirtyString = Replace(dirtyString, Chr(13), Chr(32))
            dirtyString = Replace(dirtyString, Chr(7), Chr(183))
            dirtyString = Replace(dirtyString, Chr(216), Chr(46))
            dirtyString = Replace(dirtyString, Chr(217), Chr(32))
            dirtyString = Replace(dirtyString, Chr(153), Chr(32))
        End If
        ' These replacements run whatever codeSafe is.
        dirtyString = Replace(dirtyString, ChrW(195), ChrW(137))
        dirtyString = Replace(dirtyString, ChrW(195), ChrW(132))
        dirtyString = Replace(dirtyString, ChrW(195), ChrW(141))
    End Function
    ''' <summary>
    ''' Finds best translation for phrase with all of its words translated
    ''' </summary>
    ''' <param name="phrase">phrase,</param>
    ''' <param name="translationMatrix">translationMatrix</param>
    ''' <returns>Returns best translation best translation is a translation 
    ''' for a phrase with all of its words translated,
    ''' if unavailable strict translation is shown</returns>
    ''' <remarks></remarks>
    Public Function findBestTranslation(ByVal phrase As String, Optional ByRef translationMatrix As System.Collections.Generic.List(Of CoreClasses.question) = Nothing) As String
        ' A Nothing list is replaced by the shared one; being ByRef, a caller's variable passed as
        ' Nothing receives it too.
        If translationMatrix Is Nothing Then
            translationMatrix = CoreClasses.clsLanguage.translationMatrix
        End If

        Dim translation As String
        Dim words() As String
        Dim joined As String = String.Empty
        ' Splitting on single spaces turns repeated spaces into empty words, which rejoin
        ' unchanged, so inner spacing is kept.
        words = phrase.Split(New Char() {" "c})
        translation = String.Empty
        For i As Long = 0 To words.Length - 1
            translation = findWholeWordTranslation(words(i))
            ' A word with no whole-word entry is split into runs, so "files," can still match
            ' through "files".
            If translation = "[W]" Then translation = findPartialWordTranslation(words(i))
            If translation <> "[W]" Then
                words(i) = translation
            End If
        Next
        For Each word As String In words
            joined &= word & " "
        Next
        ' Joining adds a trailing space that Trim removes before SentenceCase uppercases the first
        ' character.
        findBestTranslation = joined.Trim
        findBestTranslation = SentenceCase(findBestTranslation)
    End Function

    ''' <summary>
    ''' Puts all the setences into 
    ''' sentence case after translation
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SentenceCase(ByRef sText As String) As String
        ' Empty input gives an empty string; the rest of the text keeps its case.
        Return UCase(Left(sText, 1)) & Mid(sText, 2)
    End Function
    ''' <summary>
    ''' Splits text into runs of letters and runs of non-letters, keeping every character, so "ab,
    ''' c" gives "ab", ", " and "c".
    ''' </summary>
    Private Function FindLettersFromString(ByVal text As String) As List(Of String)
        FindLettersFromString = New Generic.List(Of String)
        Dim currentWord As String = String.Empty
        Dim i As Long = 0L
        For i = i To text.Length - 1L
            If Char.IsLetter(text(i)) Then
                currentWord = currentWord & text(i)
            Else
                If currentWord <> String.Empty Then
                    FindLettersFromString.Add(currentWord)
                    currentWord = String.Empty
                End If
                ' Collects a non-letter run by advancing i; i is stepped back afterwards because
                ' Next adds one again.
                Do
                    currentWord = currentWord & text(i)
                    ' A run that reaches the final character stops with that character unread, so
                    ' it becomes a separate one-character run on the next pass.
                    If i >= text.Length - 1 Then
                        i += 1
                        Exit Do
                    Else
                        i += 1
                        If Char.IsLetter(text(i)) Or i >= text.Length - 1 Then Exit Do
                    End If
                Loop
                FindLettersFromString.Add(currentWord)
                i -= 1
                currentWord = String.Empty
            End If
        Next i
        ' Adds a letter run that reached the end of the text.
        If currentWord <> String.Empty Then FindLettersFromString.Add(currentWord)
    End Function
    ''' <summary>
    ''' Translates when just a Partial Match is returned from the 
    ''' translationmatrix probably needs to be changed to be
    ''' work for the differences between a partial and full word match.
    ''' </summary>
    ''' <param name="stringsToTranslate">stringsToTranslate</param>
    ''' <returns>Returns translated words into phrase if possible</returns>
    ''' <remarks></remarks>
    Public Function findPartialWordTranslation(ByVal stringsToTranslate As String) As String
        ' Texts containing these markers are returned untranslated.
        If stringsToTranslate.Contains("[p]") Or stringsToTranslate.Contains("Why are you calling") Or stringsToTranslate.Contains("Thank you for") Then
            Return stringsToTranslate
        End If
        ' Removes the no-translation marker so it is not looked up as part of a word.
        stringsToTranslate = stringsToTranslate.Replace("[W]", String.Empty)
        Dim translatedWords As String = String.Empty
        Dim words As List(Of String)
        Dim currentTranslation As String = String.Empty
        words = FindLettersFromString(stringsToTranslate)
        For Each currentWord As String In words
            ' Every run, punctuation and spaces included, is looked up alone; runs without an
            ' entry are copied unchanged, so the input's punctuation is kept.
            currentTranslation = findWholeWordTranslation(currentWord)
            If currentTranslation <> "[W]" Then

                translatedWords = translatedWords & currentTranslation
            Else
                translatedWords = translatedWords & currentWord
            End If
        Next
        Return translatedWords
    End Function

    Public Function cleanString(ByRef theString As String) As String
        cleanString = theString
        ' Maps the codes dirtyString produces back to their sources, then turns spaces, question
        ' marks, exclamation marks and several control characters into Chr(217); Chr(216) becomes
        ' a full stop before spaces are mapped.
        cleanString = TrimEX(cleanString)
        cleanString = Replace(cleanString, ChrW(141), ChrW(195))
        cleanString = Replace(cleanString, ChrW(137), ChrW(195))
        cleanString = Replace(cleanString, ChrW(132), ChrW(195))
        cleanString = Replace(cleanString, Chr(183), Chr(7))
        cleanString = Replace(cleanString, Chr(216), Chr(46))
        cleanString = Replace(cleanString, Chr(32), Chr(217))
        cleanString = Replace(cleanString, Chr(63), Chr(217))
        cleanString = Replace(cleanString, Chr(33), Chr(217))
        cleanString = Replace(cleanString, Chr(10), Chr(217))
        cleanString = Replace(cleanString, Chr(11), Chr(217))
        cleanString = Replace(cleanString, Chr(23), Chr(217))
        cleanString = Replace(cleanString, Chr(11), Chr(217))
    End Function

    Public Function IsStringRTL(ByVal strText As String) As Boolean
        Dim imod, i As Integer, bRet As Boolean = False
        Dim nCharValue As Integer
        If Len(strText) = 0 Then Return False
        Dim strBytes() As Byte
        ' Unicode here is UTF-16 little-endian, so each byte pair gives a code unit as low byte +
        ' 256 * high byte; for code 1488 the bytes are 208 and 5, 208 + 256 * 5 = 1488, inside the
        ' first range.
        strBytes = System.Text.Encoding.Unicode.GetBytes(strText)
        imod = UBound(strBytes)
        For i = 0 To imod Step 2
            nCharValue = strBytes(i) + 256 * strBytes(i + 1)
            ' The first code unit in any listed range makes the result True.
            Select Case nCharValue
                Case 1424 To 1535 ' Hebrew
                    bRet = True
                    Exit For
                Case 1536 To 1791 ' Arabic
                    bRet = True
                    Exit For
                Case 1792 To 1871 ' Syriac
                    bRet = True
                    Exit For
                Case 1984 To 2047 ' N'Ko
                    bRet = True
                    Exit For
                Case 1920 To 1983 ' Thaana
                    bRet = True
                    Exit For
                Case 11568 To 11647 ' Tifinagh
                    bRet = True
                    Exit For
                Case 1872 To 1919 ' Arabic Extended
                    bRet = True
                    Exit For
            End Select
        Next
        Return bRet
    End Function
    Sub fixRTL(ByVal theControl As Control)
        Try
            ' The direction follows the control's current text, so this must run after the text is
            ' translated.
            If IsStringRTL(theControl.Text) Then
                theControl.RightToLeft = RightToLeft.Yes
            Else
                theControl.RightToLeft = RightToLeft.No
            End If
        Catch EX As Exception
            ErrLog("clsLanguage->fixrtl", "Failed")
        End Try

    End Sub
    ''' <summary>
    ''' Finds best whole word translation for the word.
    ''' </summary>
    ''' <param name="wordToTranslate">wordToTranslate</param>
    ''' <returns>Returns Translated word if found in translationMatrix 
    ''' if unable to translate word [W] is returned.</returns>
    ''' <remarks></remarks>
    Public Function findWholeWordTranslation(ByVal wordToTranslate As String) As String
        ' "[W]" marks a word with no entry; callers compare against this exact string.
        findWholeWordTranslation = "[W]"
        Try
            Dim partialMatches As String = String.Empty
            ' Every entry is scanned and later matches overwrite earlier ones, so the last match
            ' wins.
            For Each key As CoreClasses.question In translationMatrix
                If key.question Is Nothing Then Continue For

                ' The singular form is a fallback: for "FILES" PluralToSingular gives "FILE",
                ' which matches an entry whose question is "file" in any case.
                If key.question.ToUpper = PluralToSingular(wordToTranslate.ToUpper) Then
                    partialMatches = key.answer
                End If
                If key.question.ToUpper = wordToTranslate.ToUpper Then
                    findWholeWordTranslation = key.answer
                End If
            Next key
            ' An exact match takes priority over a singular match, and an empty singular answer
            ' counts as no match.
            If findWholeWordTranslation = "[W]" And partialMatches <> String.Empty Then findWholeWordTranslation = partialMatches
        Catch EX As Exception

        End Try
    End Function
    ''' <summary>
    ''' Plural to singular word string.
    ''' </summary>
    ''' <param name="plural">plural, phrase to translate to english</param>
    ''' <returns>Returns String of Translated Phrase</returns>
    ''' <remarks></remarks>
    Public Function PluralToSingular(ByVal plural As String) As String
        ' Irregular forms are checked first. The "ies" rule checks the character four from the end
        ' and drops three characters, so "cities" becomes "city". Otherwise a final "s" is
        ' dropped.
        Dim lookupString As String = plural.ToLower
        If lookupString = "children" Then
            PluralToSingular = "child"
        ElseIf lookupString = "people" Then
            PluralToSingular = "person"
        ElseIf lookupString = "men" Then
            PluralToSingular = "man"
        ElseIf lookupString = "women" Then
            PluralToSingular = "woman"
        ElseIf lookupString = "mice" Then
            PluralToSingular = "mouse"
        ElseIf lookupString.EndsWith("ies") AndAlso lookupString.Length >= 4 AndAlso "aeiou".IndexOf(lookupString.Substring(lookupString.Length - 4, 1)) < 0 Then
            PluralToSingular = plural.Substring(0, plural.Length - 3) & "y"
        ElseIf lookupString.EndsWith("s") Then
            PluralToSingular = plural.Substring(0, plural.Length - 1)
        Else
            PluralToSingular = plural
        End If
        ' Restores the input's casing: lowercase input gives lowercase, all-uppercase gives
        ' uppercase, and mixed case such as "Cities" returns "City" as built from the original
        ' letters.
        If plural = lookupString Then
            Return PluralToSingular.ToLower
        ElseIf plural = plural.ToUpper Then
            Return PluralToSingular.ToUpper
        Else
            Return PluralToSingular
        End If
    End Function
#End Region
End Class
