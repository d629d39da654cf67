' Tests of the language database (Databases\language.SDF) through structlang and classmenu.

Public Class LanguageTests

    Public Sub New()
        LayDatabases("language.SDF")
        lang.loaded = Nothing
    End Sub

    ' The power-up step: frmPowerUpLoading loads the available languages, then English.
    <Fact>
    Public Sub PowerUpLoadsEnglish()
        lang.loadavailable(False)
        Assert.True(lang.loadlanguage("ENGLISH"))
        Assert.Equal("ENGLISH", lang.loaded)
        Assert.Equal("english", selectedlanguageinlocal)
        Assert.Equal("Main Menu", lang.titles(1))
        Assert.Equal("System Message", lang.dialogs(9))
        Assert.Equal("01", lang.version)
        Assert.Equal("", lang.keyrefs(0))
    End Sub

    ' Row 39 is the calibration menu: four items, the last (warning frequency) shows a value and is
    ' the one MenuCalibration edits under the title names(187).
    <Fact>
    Public Sub CalibrationMenuFromRow39()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        menus.presetmenu(39, New Label)
        Assert.Equal(4, menus.count)
        Assert.Equal(lang.names(187), menus.item(3).name)
        Assert.Equal(1, menus.item(3).flags And 1)
        Dim names As New List(Of String)
        For i As Integer = 0 To 3
            Assert.False(String.IsNullOrEmpty(menus.item(i).name))
            Assert.DoesNotContain(menus.item(i).name, names)
            names.Add(menus.item(i).name)
        Next
    End Sub

    ' Every language the language menu offers loads, and the reading-setup menu keeps its layout.
    <Fact>
    Public Sub EveryLanguageLoads()
        lang.loadavailable(False)
        For i As Integer = structlang.lang_en To structlang.lang_kr
            Assert.True(lang.loadlanguage(lang.languagesinenglish(i)))
            Assert.Equal(lang.languagesinenglish(i).ToLower, selectedlanguageinlocal)
            Assert.False(String.IsNullOrEmpty(lang.titles(1)))
        Next
        Assert.Equal(10, lang.available("english").Split(",").Length)
        lang.loadlanguage("ENGLISH")
        menus.presetmenu(41, New Label)
        Assert.Equal(4, menus.count)
    End Sub

    ' Soft-key captions are split on commas, and formatted messages take their arguments.
    <Fact>
    Public Sub CaptionsAndFormats()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        For i As Integer = 0 To UBound(lang.keyrefs)
            Assert.DoesNotContain(",", lang.keyrefs(i))
        Next
        Assert.Equal(4, lang.keyrefsmuli(1, 0, 18, 19).Split(",").Length)
        Assert.Equal("2 of 7", String.Format(lang.dialogs(206), 2, 7))
        Assert.Contains("5", String.Format(lang.dialogsnext(442, 1), 5))
    End Sub

End Class
