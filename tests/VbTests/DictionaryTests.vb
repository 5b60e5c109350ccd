Imports System.IO
Imports Xunit

Public Class DictionaryTests

    Private Shared Function LanguageFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "dict_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Catalog lines read ID=name;code;code page;LCIDs. The LCIDs are optional and comma
        ' separated, and DE has no text file in this folder.
        File.WriteAllText(Path.Combine(dir, "Languages.ini"),
            "[LANGUAGES]" & vbCrLf &
            "; catalog" & vbCrLf &
            "IT=Italiano;it;1252;1040" & vbCrLf &
            "EN=English;en;1252;1033,2057" & vbCrLf &
            "DE=Deutsch;de;1252" & vbCrLf)
        ' The [Other] section's key lies outside the language's section, so it must not be found.
        File.WriteAllText(Path.Combine(dir, "English.ini"),
            "[English]" & vbCrLf &
            "LANGUAGE_NAME=English (UK)" & vbCrLf &
            "HELLO = Hello world " & vbCrLf &
            "TWO_LINES=first|second" & vbCrLf &
            "PIECES=a|b||c" & vbCrLf &
            "[Other]" & vbCrLf &
            "MISSING_HERE=no" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "Italiano.ini"), "[Italiano]" & vbCrLf & "HELLO=Ciao" & vbCrLf)
        Return dir
    End Function

    <Fact>
    Public Sub GetText_TranslatesFallsBackAndBreaksLines()
        Dim dir As String = LanguageFolder()
        Dim dic As New Dallaza.Dictionary.Dictionary(Path.Combine(dir, "English.ini"), "English")
        ' Keys match without regard to case, and values are trimmed.
        Assert.Equal("Hello world", dic.GetText("hello", "default"))
        Assert.Equal("default text", dic.GetText("MISSING_HERE", "default text"))
        Assert.Equal("first" & vbNewLine & "second", dic.GetText("TWO_LINES", ""))
        ' A single "|" becomes a line break and "||" a literal "|": "a|b||c" gives "a", a break,
        ' then "b|c".
        Assert.Equal("a" & vbNewLine & "b|c", dic.GetText("PIECES", ""))
        Assert.Equal("", dic.GetText("NOTHING", ""))
    End Sub

    <Fact>
    Public Sub GetText_WithoutLanguageGivesTheDefaultAsIs()
        Dim dic As New Dallaza.Dictionary.Dictionary(Path.Combine(LanguageFolder(), "English.ini"), Nothing)
        ' With no language, the default comes back as given, with its "|" untranslated.
        Assert.Equal("x|y", dic.GetText("HELLO", "x|y"))
    End Sub

    <Fact>
    Public Sub AvailableLanguages_ReadsTheCatalogSorted()
        Dim dir As String = LanguageFolder()
        Dim all = Dallaza.Dictionary.Dictionary.AvailableLanguages(Path.Combine(dir, "Languages.ini"))
        Assert.Equal({"Deutsch", "English", "Italiano"}, all.Select(Function(l) l.LanguageName).ToArray())
        Dim en = all(1)
        Assert.Equal("EN", en.LanguageID)
        Assert.Equal("en", en.LanguageCode)
        Assert.Equal(1252, en.LanguageWindCode)
        Assert.Equal({1033, 2057}, en.LanguageLCID.ToArray())
        ' ToString shows LANGUAGE_NAME from English.ini, found beside the catalog, instead of the
        ' catalog name.
        Assert.Equal("English (UK)", en.ToString())
        ' DE lists no LCIDs, so LanguageLCID is Nothing rather than empty.
        Assert.Null(all(0).LanguageLCID)

        ' With True, languages without a text file beside the catalog are left out, which drops
        ' Deutsch.
        Dim withTexts = Dallaza.Dictionary.Dictionary.AvailableLanguages(Path.Combine(dir, "Languages.ini"), True)
        Assert.Equal({"English", "Italiano"}, withTexts.Select(Function(l) l.LanguageName).ToArray())
        ' The name is looked up without regard to case.
        Assert.Equal({"IT"}, Dallaza.Dictionary.Dictionary.LanguageId(Path.Combine(dir, "Languages.ini"), "italiano").ToArray())
    End Sub

    <Fact>
    Public Sub SectionWrapper_SkipsEmptyKeysAndMissingSections()
        Dim dir As String = LanguageFolder()
        Dim f As String = Path.Combine(dir, "pairs.ini")
        ' Of these three lines, only "k=a==b" is kept, because an empty value or an empty key
        ' drops the line. Its value comes back as "a=b".
        File.WriteAllText(f, "[S]" & vbCrLf & "k=a==b" & vbCrLf & "empty=" & vbCrLf & "=v" & vbCrLf)
        Dim pairs = Dallaza.Dictionary.APIs.GetPrivateProfileSectionWrapper("s", f)
        Assert.Single(pairs)
        Assert.Equal("k", pairs(0).key)
        Assert.Equal("a=b", pairs(0).value)
        ' A missing section gives Nothing, while an existing section name matches in any case.
        Assert.Null(Dallaza.Dictionary.APIs.GetPrivateProfileSectionWrapper("NONE", f))
    End Sub

End Class
