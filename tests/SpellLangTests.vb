Imports LibLorbeto.Spell

Public Class SpellLangTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Writes the lines under the test folder as UTF-8 with a CRLF after each one, the last
    ''' included, creating any missing folders first.
    ''' </summary>
    Private Sub Write(Name As String, ParamArray Lines() As String)
        Dim p = Path.Combine(Dir, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, String.Join(vbCrLf, Lines) & vbCrLf, System.Text.Encoding.UTF8)
    End Sub

    <Fact>
    Public Sub SpellCheck()
        Write("Dict/en/words.txt", "the", "cat", "sat", "on")
        Write("Dict/off.txt", "zebra")
        Write("Dict/custom.txt", "lorbeto")
        ' "off" goes into the SuppressDict set before InitDict, so Dict/off.txt is not loaded and
        ' "zebra" counts as a mistake.
        cSettings.AddToSet("SuppressDict", "off")
        Assert.True(cSpell.InitDict(Dir))
        Assert.True(cSpell.DictAvailable)
        ' Capitalised words, words from custom.txt and numbers all pass.
        Assert.True(cSpell.WordOK("Cat"))
        Assert.True(cSpell.WordOK("Lorbeto"))
        Assert.True(cSpell.WordOK("2024"))
        Assert.False(cSpell.WordOK("zebra"))
        ' Each mistake is listed once, in order of first appearance, and the comma after "zebra"
        ' is not part of the word.
        Assert.Equal({"dgo", "zebra"}, cSpell.GetSpellingMistakes("The dgo sat on zebra, the dgo").ToArray)
        Dim found = modSpellCheckRTF.SpellCheckPlainText("the dgo sat")
        Assert.Equal({"dgo"}, found.Select(Function(m) m.strMatch).ToArray)
        ' Matches are read from 1; Loc 4 is the zero-based offset of "dgo" in "the dgo sat" and 3
        ' its length.
        Assert.Equal({4, 3}, {found(1).Loc, found(1).Len})
        ' RTF control words such as \pard and \b are not checked, only the text.
        Assert.Equal({"qat"}, modSpellCheckRTF.SpellCheckRRTF("{\rtf1\pard\b the\b0  qat\par}").Select(Function(m) m.strMatch).ToArray)
        Assert.True(cSpell.AddWordToCustomDict("dgo"))
        Assert.Contains("dgo", File.ReadAllText(Path.Combine(Dir, "Dict", "custom.txt")))
        ' A word added to custom.txt from outside counts only after ReloadCustomDict.
        File.AppendAllText(Path.Combine(Dir, "Dict", "custom.txt"), "qat" & vbCrLf)
        Assert.True(cSpell.ReloadCustomDict())
        Assert.Empty(cSpell.GetSpellingMistakes("the dgo qat"))
    End Sub

    <Fact>
    Public Sub UITranslation()
        ' A line starting with "#" is a comment, the first other line names the language, and each
        ' later "source||translation" line is one entry.
        Write("Languages/fr.txt", "# French", "Français", "Open||Ouvrir", "Save file||Enregistrer")
        Write("Languages/de.txt", "Deutsch", "Open||Öffnen")
        Write("Languages/Template.txt", "English", "Open||", "Save file||")
        ' An ANSI (code page 1252) file, with no byte-order mark.
        File.WriteAllBytes(Path.Combine(Dir, "Languages", "es.txt"), System.Text.Encoding.Latin1.GetBytes("Espa" & ChrW(241) & "ol" & vbCrLf & "Open||Abrir" & vbCrLf))
        Dim lang As New clsLang
        lang.Init(Dir)
        ' fr, de and es count as languages; Template.txt does not.
        Assert.Equal(3, lang.LanguageCount)
        lang.SetLanguage("Français")
        Assert.Equal("Français", lang.CurrentLanguage)
        ' The trailing space of the source is kept on the translation.
        Assert.Equal("Ouvrir ", lang.GetTranslation("Open "))
        Assert.Equal("Close", lang.GetTranslation("Close"))
        lang.SetLanguage("Deutsch")
        ' With German selected, French text is translated too, and reverting to English maps
        ' Öffnen back to Open.
        Assert.Equal("Öffnen", lang.GetTranslation("Ouvrir"))
        lang.RevertToEnglish()
        Assert.Equal("English", lang.CurrentLanguage)
        Assert.Equal("Open", lang.GetTranslation("Öffnen"))
        Dim template = Path.Combine(Dir, "Languages", "Template.txt")
        lang.AddStringToTemplate("Quit", template)
        lang.ForceConformLanguageFiles()
        Dim de = File.ReadAllText(Path.Combine(Dir, "Languages", "de.txt"))
        Assert.Contains("Open||Öffnen", de)
        ' Conforming adds the template's new entry to de.txt as a commented "# Quit||Quit" line
        ' and keeps the existing translation.
        Assert.Contains("# Quit||Quit", de)
        ' Conformed files load again: the Unicode one line by line, the ANSI one with its accents.
        Dim again As New clsLang
        again.Init(Dir)
        again.SetLanguage("Deutsch")
        Assert.Equal("Öffnen", again.GetTranslation("Open"))
        again.SetLanguage("Espa" & ChrW(241) & "ol")
        Assert.Equal("Abrir", again.GetTranslation("Open"))
    End Sub
End Class
