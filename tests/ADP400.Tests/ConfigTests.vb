' Tests of the instrument configuration (classconfig, CONFIG.SDF) and of the number entry range
' check (classnumin), through the program's own code.
Imports System.Reflection

''' <summary>
''' Each test starts from a freshly laid CONFIG.SDF, because xUnit builds a new instance of the
''' class for every test and the constructor runs before each one.
''' </summary>
Public Class ConfigTests

    Public Sub New()
        LayDatabases("CONFIG.SDF")
    End Sub

    <Fact>
    Public Sub SavedSettingIsThereAfterReload()
        ' Both groups are saved, then their fields are overwritten in memory before the reload, so
        ' reading back 45 and "bob" shows the values came from the database and not from fields
        ' that were left untouched.
        config.record.multiinterval = 45
        config.syslogopts.filter.user = "bob"
        config.record.save()
        config.syslogopts.save()
        config.record.multiinterval = 10
        config.syslogopts.filter.user = ""
        config.loadfromdatabase()
        Assert.Equal(45, config.record.multiinterval)
        Assert.Equal("bob", config.syslogopts.filter.user)
    End Sub

    <Fact>
    Public Sub MissingRowLoadsTheDefaultAndIsWritten()
        ' The 0.4 set here is never saved, so the reload must replace it with 0.2.
        config.temp.ticktol = 0.4!
        config.loadfromdatabase()
        Assert.Equal(0.2!, config.temp.ticktol)
        Dim ticktol As Single = 0
        ' Load_Config_Item reads through the connection that DB_Open(True, ...) opens, so it has
        ' to run between the open and DB_Open(False).
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "")
        ' The fallback "9" differs from the expected 0.2, so getting 0.2 shows that a stored row
        ' was read.
        Assert.True(config.Load_Config_Item("temp_ticktol", ticktol, "9"))
        SQL.DB_Open(False)
        Assert.Equal(0.2!, ticktol)
    End Sub

    <Fact>
    Public Sub LoadConfigItemReadsTheStoredTypedValue()
        Dim ip As Net.IPAddress = Nothing
        Dim pinlength As Byte = 0
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "")
        Assert.True(config.Load_Config_Item("users_netauthserverip", ip, "10.0.0.1"))
        Assert.True(config.Load_Config_Item("users_pinlength", pinlength, "8"))
        SQL.DB_Open(False)
        Assert.Equal("127.0.0.1", ip.ToString)
        Assert.Equal(CByte(3), pinlength)
    End Sub

    ' As a screen does: back the group up on entry, change it, restore it on quit.
    <Fact>
    Public Sub GroupIsRestoredOnQuit()
        ' The backup is built with the group's own name and then filled by copycontents, the same
        ' pair of steps a screen uses when it is entered.
        Dim backup As New classconfig.classlogoptions(config.savedresultsopts.name)
        config.savedresultsopts.copycontents(backup)
        Dim format As Byte = config.savedresultsopts.format
        Dim batch As String = config.savedresultsopts.filter.batch
        ' Flipping format between 0 and 1 and appending "B12" to batch changes both fields
        ' whatever the stored values are, even when batch is empty.
        config.savedresultsopts.format = If(format = 0, 1, 0)
        config.savedresultsopts.filter.batch = batch & "B12"
        Assert.True(config.savedresultsopts.different(backup))
        backup.copycontents(config.savedresultsopts)
        Assert.False(config.savedresultsopts.different(backup))
        Assert.Equal(format, config.savedresultsopts.format)
        Assert.Equal(batch, config.savedresultsopts.filter.batch)
    End Sub

    ' A backup's config.sdf is taken only when its methods use the limits format this software reads.
    <Fact>
    Public Sub BackupConfigWithOtherMethodLimitsIsIncompatible()
        ' The check works on a copy in Temp so that the laid CONFIG.SDF stays as it is; the first
        ' assert shows the unchanged copy passes.
        Dim copy As String = "\SDMemory\ADP400\Temp\config.sdf"
        IO.File.Copy("\SDMemory\ADP400\Databases\CONFIG.SDF", copy, True)
        Assert.True(config.checkcompatibility(copy, "", False))
        SQL.DB_Open(True, copy, "")
        ' Only the limits of the method with i=1 change to '1;', and that alone makes the copy
        ' incompatible.
        SQL.SQL_Execute("UPDATE methods SET limits='1;' WHERE i=1")
        SQL.DB_Open(False)
        Assert.False(config.checkcompatibility(copy, "", False))
    End Sub

    <Fact>
    Public Sub BackupReminderFollowsTheSchedule()
        Dim reminder As New Date(2000, 1, 1)
        ' The weekly schedule counts seven days from 10 March, giving 17 March.
        config.calc_filterreminder(reminder, New Date(2026, 3, 10), classconfig.classmaint.backupschedules.weekly)
        Assert.Equal(New Date(2026, 3, 17), reminder)
        ' With no schedule the reminder keeps its previous value, 17 March, and the 31 January
        ' date passed in has no effect.
        config.calc_filterreminder(reminder, New Date(2026, 1, 31), classconfig.classmaint.backupschedules.none)
        Assert.Equal(New Date(2026, 3, 17), reminder)
    End Sub

    ' Drives the entry form from a timer: each entry screen gets the next soft key of keys (D enter,
    ' A quit), each message popup is closed with OK and counted.
    Private Function EntryDriver(ByVal keys As String, ByVal popups As List(Of String)) As Timer
        ' A WinForms Timer raises Tick on the UI thread, so the ticks are handled while the modal
        ' entry dialog's message loop is running.
        Dim driver As New Timer With {.Interval = 200}
        Dim entries As Integer = 0
        Dim shown As New Showings
        AddHandler driver.Tick, Sub()
                                    ' Popups are looked for first, so a popup raised over an entry
                                    ' screen is closed before that screen gets its next key.
                                    For Each f As Form In Application.OpenForms
                                        If TypeOf f Is frmOBDAREX_Msgpopup AndAlso shown.Ready(f) Then
                                            popups.Add(msgpopup.message)
                                            f.DialogResult = DialogResult.OK
                                            ' Each tick acts on at most one form; the next step
                                            ' waits until shown.Ready accepts the next form.
                                            Exit Sub
                                        End If
                                    Next
                                    For Each f As Form In Application.OpenForms
                                        ' The entries counter stops the driver once every key has
                                        ' been used, so a later entry screen is left alone.
                                        If TypeOf f Is frmOBDAREX_NumericalEntry AndAlso entries < keys.Length AndAlso shown.Ready(f) Then
                                            entries += 1
                                            f.GetType.GetMethod("picboxSoft" & keys(entries - 1) & "_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, Nothing})
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        ' English is loaded so that the popup text matches the literal the tests compare with.
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        driver.Start()
        Return driver
    End Function

    <Fact>
    Public Sub NumberOutsideTheRangeIsRefused()
        Dim entered As Integer = 500
        Dim popups As New List(Of String)
        ' The D press enters 500, which is above 365, so a popup appears. After OK, the entry
        ' screen takes the A press and quits.
        Dim driver As Timer = EntryDriver("DA", popups)
        Dim result As DialogResult = numin.showdialoglimitedrange("Interval", "Value:", entered, 0, "", classnumin.states.blank, classnumin.states.blank, 0, 365, False)
        driver.Stop()
        Assert.Equal({"Value must be from 0 to 365."}, popups)
        Assert.Equal(classnumin.actionresults.quit, numin.action)
        Assert.Equal(DialogResult.Cancel, result)
        ' The refused entry leaves the caller's variable at 500, and the quit ends the dialog with
        ' Cancel.
        Assert.Equal(500, entered)
    End Sub

    <Fact>
    Public Sub NumberInsideTheRangeIsTaken()
        Dim entered As Single = 0.4!
        Dim popups As New List(Of String)
        Dim driver As Timer = EntryDriver("D", popups)
        ' 0.4 lies inside 0.2 to 0.5, so D alone accepts it without any popup.
        Dim result As DialogResult = numin.showdialoglimitedrange("Tolerance", "Value:", entered, 29, "", 2, 2, 0.2, 0.5, False)
        driver.Stop()
        Assert.Empty(popups)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal(0.4!, entered)
    End Sub

End Class
