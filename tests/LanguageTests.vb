''' <summary>
''' Checks clsLanguage: loading a language file into the shared translationMatrix and translating a
''' control tree and its tooltips, plus the plural and right-to-left string helpers. Translation
''' tests clear translationMatrix first because it is shared across instances and tests.
''' </summary>
Public Class LanguageTests
    ''' <summary>
    ''' Builds one question entry in the layout the loader reads. The phrase and the translation are
    ''' each followed by tab padding before their closing tag, and both counters are set to zero.
    ''' </summary>
    Private Shared Function entry(ByVal phrase As String, ByVal translation As String) As String
        Dim t As String = vbTab & vbTab
        Return t & "<phrase>" & phrase & t & "</phrase>" & vbCrLf & t & "<translation>" & translation & t & "</translation>" & vbCrLf &
               t & "<timesRight>0" & t & "</timesRight>" & vbCrLf & t & "<timesWrong>0" & t & "</timesWrong>" & vbCrLf
    End Function

    <Fact>
    Public Sub TranslateLanguageTranslatesControlTextAndTooltips()
        Dim path As String = TempFile("spanish.lang")
        ' The questions element holds the entry count, 3, which matches the three entries appended
        ' after it.
        IO.File.WriteAllText(path, "<language>" & vbCrLf & vbTab & "<questions additionalStrings=""0"">3</questions>" & vbCrLf &
                             entry("open", "abrir") & entry("file", "archivo") & entry("save", "שמור") & "</language>")
        clsLanguage.translationMatrix = New List(Of question)
        Dim form As New Form With {.Text = "save"}
        Dim tips As New ToolTip
        Dim button As New Button With {.Text = "Open files"}
        Dim label As New Label With {.Text = "save"}
        Dim panel As New Panel
        panel.Controls.Add(label)
        ' The label sits inside a panel, so translation has to recurse into child controls.
        form.Controls.AddRange(New Control() {button, panel})
        tips.SetToolTip(button, "open file.")
        Dim target As Control = form

        Dim language As New clsLanguage With {.language = path}
        language.translateLanguage(target, tips)

        ' Translation works word by word. "Open files" becomes "Abrir archivo", so the plural
        ' "files" must be matched through "file", and the capital on the first word is kept.
        Assert.Equal("Abrir archivo", button.Text)
        Assert.Equal("Abrir archivo.", tips.GetToolTip(button))
        ' The Hebrew translation is right-to-left, so the label gets RightToLeft.Yes, while the
        ' button with Spanish text stays at No.
        Assert.Equal("שמור", form.Text)
        Assert.Equal("שמור", label.Text)
        Assert.Equal(RightToLeft.Yes, label.RightToLeft)
        Assert.Equal(RightToLeft.No, button.RightToLeft)
    End Sub

    <Fact>
    Public Sub EnglishOrMissingFileLeavesTheTextAlone()
        clsLanguage.translationMatrix = New List(Of question)
        Dim form As New Form
        form.Controls.Add(New Button With {.Text = "Open files"})
        Dim target As Control = form
        ' A language path that does not exist loads nothing, so the matrix stays empty and the
        ' text is left unchanged.
        Dim language As New clsLanguage With {.language = TempFile("no-such.lang")}
        language.translateLanguage(target)
        Assert.Equal("Open files", form.Controls(0).Text)
        Assert.Empty(clsLanguage.translationMatrix)
    End Sub

    <Fact>
    Public Sub PluralToSingularKeepsTheInputsCase()
        Dim language As New clsLanguage
        ' These cases cover an irregular plural, an -ies plural and a plain -s plural. The result
        ' keeps the case of the input, whether upper or title case, and a word that is the same in
        ' both forms comes back unchanged.
        Assert.Equal("child", language.PluralToSingular("children"))
        Assert.Equal("CITY", language.PluralToSingular("CITIES"))
        Assert.Equal("File", language.PluralToSingular("Files"))
        Assert.Equal("sheep", language.PluralToSingular("sheep"))
    End Sub

    <Fact>
    Public Sub IsStringRTLFindsRightToLeftScripts()
        Dim language As New clsLanguage
        ' U+05D0 is Hebrew and U+0627 is Arabic. One such character anywhere makes the whole
        ' string right-to-left, while an empty string is not.
        Assert.True(language.IsStringRTL("abc " & ChrW(&H5D0)))
        Assert.True(language.IsStringRTL(ChrW(&H627)))
        Assert.False(language.IsStringRTL("plain text"))
        Assert.False(language.IsStringRTL(String.Empty))
    End Sub
End Class
