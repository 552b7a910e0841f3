' Exercises the NLS translation loader against a language file built on the fly. Each test writes
' a Demo_lan_<culture>.txt into a fresh temporary folder, constructs NLS from app name, culture
' and folder, then checks lookups, substitutions and escape handling. It also checks the error
' code and text left in LastErrorCode and LastError. Lookups by section and key ignore case, and a
' failed lookup returns a ?SECTION.Key? marker instead of text.
Imports VALRETIA.Framework.Text

Public Class NLSTests
    Private Shared Function LangDir(ByVal culture As String) As String
        Dim dir As String = TestDir.Make()
        ' The lines cover comment forms, an entry before any section, \(n) placeholders, escapes
        ' and a key with a trailing space; eight of them count as translations, the two comment
        ' lines do not.
        File.WriteAllLines(Path.Combine(dir, "Demo_lan_" & culture & ".txt"), New String() {
            "; comment line",
            "Top=before any section",
            "[PROF]",
            "Modul1=Bereich (\(0)), Bild \(1).",
            "   ' indented comment=ignored",
            "Lines=a\nb\tc\sd\\e\*hidden",
            "Max=12",
            "Formula=a=b",
            "Bad=12a",
            "Gap=\(5)x",
            "Text1 =spaced"})
        Return dir
    End Function

    <Fact>
    Public Sub LoadsFileAndTranslates()
        Dim nls As New NLS("Demo", "de-DE", LangDir("de-DE"))
        Assert.Equal("Demo_lan_de-DE.txt", nls.LangFileName)
        Assert.Equal(8, nls.TranslationsCount)
        ' Only the first = splits key from text, so Formula=a=b yields a=b.
        Assert.Equal("a=b", nls.NLTranslate("prof", "formula"))
        Assert.Equal("Bereich (1), Bild 4.", nls.NLTranslate("PROF", "Modul1", "1", "4"))
        Assert.Equal("before any section", nls.NLTranslate("", "top"))
        ' \n becomes NewLine, \t a tab, \s a space and \\ one backslash, while \* cuts off the
        ' rest, so "hidden" is dropped.
        Assert.Equal("a" & Environment.NewLine & "b" & vbTab & "c d\e", nls.NLTranslate("prof", "LINES"))
        Dim rc As Integer = -1
        ' GetNLInt takes section and key joined by a dot and reports its outcome through rc.
        Assert.Equal(12, nls.GetNLInt("Prof.Max", rc))
        Assert.Equal(NLS.NLERR_NO_ERROR, rc)
    End Sub

    <Fact>
    Public Sub FallsBackToOtherRegionOfLanguage()
        Dim dir As String = LangDir("de-AT")
        Dim nls As New NLS With {.AppName = "Demo"}
        nls.LangFilePath = dir
        ' Only a de-AT file exists, and assigning LangFilePath is expected to load it and report
        ' de-AT as the language.
        Assert.Equal("de-AT", nls.Language)
        Assert.Equal("Demo_lan_de-AT.txt", nls.LangFileName)
        Assert.Equal(dir, nls.LangFilePath)
        Assert.Equal("12", nls.NLTranslate("prof", "max"))
    End Sub

    <Fact>
    Public Sub ErrorsSetCodeAndText()
        Dim nls As New NLS("Demo", "de-DE", LangDir("de-DE"))
        Dim rc As Integer
        Assert.Equal("?PROF.None?", nls.NLTranslate("PROF", "None"))
        Assert.Equal(NLS.NLERR_NO_STRING, nls.LastErrorCode)
        ' The message shows the key lower-cased, unlike the returned marker, which keeps the
        ' caller's casing.
        Assert.Equal("Text with key 'prof.none' not found", nls.LastError)
        ' The stored key is "Text1 " with its space, so a lookup of Text1 misses.
        Assert.Equal("?PROF.Text1?", nls.NLTranslate("PROF", "Text1"))
        ' Modul1 needs two values; with only one, \(1) is replaced by a marker and the insert
        ' error is set.
        Assert.Equal("Bereich (1), Bild ?(1)<-Data?.", nls.NLTranslate("PROF", "Modul1", "1"))
        Assert.Equal(NLS.NLERR_NO_INSERT_VALUE, nls.LastErrorCode)
        Assert.Equal("No data for substitution 1", nls.LastError)
        Assert.Equal(0, nls.GetNLInt("prof.bad", rc))
        Assert.Equal(NLS.NLERR_NO_VALID_NUMBER, rc)
        Assert.Equal(0, nls.GetNLInt("prof.missing", rc))
        Assert.Equal(NLS.NLERR_NO_STRING, rc)
    End Sub

    <Fact>
    Public Sub MissingFileReportsNoFileFound()
        Dim nls As New NLS("Other", "fr-FR", LangDir("de-DE"))
        Assert.Equal(NLS.NLERR_NO_FILE_FOUND, nls.LastErrorCode)
        Assert.StartsWith("No file found, looking for:", nls.LastError)
        Assert.Equal(0, nls.TranslationsCount)
        Assert.Equal("?a.b?", nls.NLTranslate("a", "b"))
    End Sub

    <Fact>
    Public Sub LanguageSetterFallsBackToDefaultCulture()
        Dim nls As New NLS("Demo", "de-DE", LangDir("de-DE"))
        ' No fr-FR file exists, so the loaded de-DE language and its eight entries stay.
        nls.Language = "fr-FR"
        Assert.Equal("de-DE", nls.Language)
        Assert.Equal(8, nls.TranslationsCount)
    End Sub
End Class
