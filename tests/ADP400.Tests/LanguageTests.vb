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

    ' A setting's row is named for the value it shows: export options (format, destination, schedule) and
    ' the backup (schedule, destination), where one setting keeps one word on both screens.
    <Fact>
    Public Sub ExportAndBackupRowsNameTheirValues()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        Dim rows = Function(first As Integer, last As Integer) Enumerable.Range(first, last - first + 1).Select(Function(i) menus.item(i).name & ": " & menus.item(i).value).ToArray()
        Dim keep As Integer = IdleExitOff()
        Using export As New MenuDataSavedOptionsExport
            export.exportoptions = New classconfig.classlogoptions("test")
            export.exportoptions.format = classconfig.classlogoptions.enumformat.pdf
            export.GetType.GetMethod("OnLoad", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(export, {EventArgs.Empty})
            Assert.Equal({"Format: PDF", "Destination: USB", "Schedule: None"}, rows(0, 2))
        End Using
        Using backup As New MenuMaintenanceBackup
            backup.GetType.GetMethod("OnLoad", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(backup, {EventArgs.Empty})
            Assert.Equal({"Schedule", "Destination"}, {menus.item(1).name, menus.item(2).name})
        End Using
        users.keeploggedin = keep
    End Sub

    ' The order row of the log options reads the order the list is shown in (sortorder newestfirst, oldestfirst).
    <Fact>
    Public Sub SortOrderRowReadsTheListOrder()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        Dim kept As Byte = config.syslogopts.filter.order
        Dim shown As New List(Of String)
        Try
            Using options As New MenuDataSyslogOptions
                For Each order As Byte In {classconfig.classlogoptions.classfilteroptions.sortorder.newestfirst, classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst}
                    config.syslogopts.filter.order = order
                    options.setuptext(True)
                    shown.Add(menus.item(1).value)
                Next
            End Using
        Finally
            config.syslogopts.filter.order = kept
        End Try
        Assert.Equal({"Newest first", "Oldest first"}, shown)
    End Sub

End Class
