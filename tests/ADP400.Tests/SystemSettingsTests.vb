' Tests of Setup -> System: the remote display (Display screen) and the instrument's clock (Date & Time
' screen), through the screens' own steps and the routines they call. The clock is the board's
' (stubs/device keeps it in the app folder's clock.offset); each clock test puts that file back.
Imports System.Reflection

Public Class SystemSettingsTests

    Private Const ClockFile As String = AppFolder & "/clock.offset"

    Public Sub New()
        LayDatabases("CONFIG.SDF")
        IdleExitOff()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
    End Sub

    Private Shared Function KeepClock() As Byte()
        Return If(IO.File.Exists(ClockFile), IO.File.ReadAllBytes(ClockFile), Nothing)
    End Function

    Private Shared Sub PutClockBack(ByVal kept As Byte())
        If kept Is Nothing Then IO.File.Delete(ClockFile) Else IO.File.WriteAllBytes(ClockFile, kept)
    End Sub

    ' As Select on Remote Display does, its list answered with the item at position pick.
    Private Shared Sub SelectRemoteDisplay(ByVal screen As MenuSetupSystemDisp, ByVal pick As Integer)
        Dim driver As New Timer With {.Interval = 200}
        Dim shown As New Showings
        AddHandler driver.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If TypeOf f Is frmOBDAREX_ListDialog AndAlso shown.Ready(f) Then
                                            driver.Stop()
                                            alist.curpos = pick
                                            f.GetType.GetMethod("picboxSoftD_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, Nothing})
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        driver.Start()
        menus.curpos = 1
        menus.action = classmenu.menuaction.selected
        screen.menuactions()
        driver.Stop()
    End Sub

    <Fact>
    Public Sub RemoteDisplayOnStartsTheViewerAndOffStopsIt()
        Using screen As New MenuSetupSystemDisp
            screen.setuptext(True)
            SelectRemoteDisplay(screen, 1)
            Dim viewer As Process = process_remotedisp
            Try
                Assert.False(viewer.HasExited)
                SelectRemoteDisplay(screen, 0)
                Assert.Null(process_remotedisp)
                Assert.True(viewer.HasExited)
            Finally
                If Not viewer.HasExited Then viewer.Kill()
                process_remotedisp = Nothing
                config.disp.remotedisp = 0
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ClockSetByHandIsWhatNowGives()
        Dim kept As Byte() = KeepClock()
        Try
            Dim wanted As New Date(2024, 3, 15, 9, 45, 0)
            Assert.True(config.datetime.setclockfromdate(wanted))
            Assert.InRange((Now - wanted).TotalSeconds, 0, 5)
        Finally
            PutClockBack(kept)
        End Try
    End Sub

    ' As the Date & Time screen does when it is left with summer time switched on.
    <Fact>
    Public Sub SummerTimeOnMovesTheClockAnHourOn()
        Dim kept As Byte() = KeepClock()
        Try
            Using screen As New MenuSetupSystemTime
                screen.setuptext(True)
                Dim before As Date = Now
                config.datetime.summertime = 1
                menus.action = classmenu.menuaction.quit
                screen.menuactions()
                Assert.InRange((Now - before.AddHours(1)).TotalSeconds, 0, 5)
            End Using
        Finally
            PutClockBack(kept)
            config.datetime.summertime = 0
        End Try
    End Sub

    ' chronyd serves this machine's time on 127.0.0.1:123; -x: it never sets it, and it is started
    ' without the preloaded shim, so the board's clock is not its clock.
    <Fact>
    Public Sub TimeServerTimePlusTheOffsetIsWhatNowGives()
        Dim conf As String = IO.Path.Combine(IO.Path.GetTempPath(), "adp400-chrony.conf")
        IO.File.WriteAllText(conf, "bindaddress 127.0.0.1" & vbLf & "port 123" & vbLf & "allow 127.0.0.1" & vbLf &
                             "local stratum 10" & vbLf & "cmdport 0" & vbLf & "pidfile " & conf & ".pid" & vbLf)
        Dim psi As New ProcessStartInfo("chronyd", "-x -d -u root -f " & conf) With {.UseShellExecute = False, .RedirectStandardError = True}
        psi.EnvironmentVariables.Remove("LD_PRELOAD")
        Dim chronyd As Process = Process.Start(psi)
        Dim kept As Byte() = KeepClock()
        Try
            IO.File.Delete(ClockFile)
            Dim server As Date = Date.UtcNow
            config.datetime.timeserver = "127.0.0.1"
            config.datetime.localtimeoffset = TimeSpan.FromHours(2)
            Dim networktime As Date = Nothing
            Dim waited As New Stopwatch
            waited.Start()
            Do
                config.datetime.syncroniseclocktonetwork(classconfig.classdatetime.enumsyncclockmode.sync_auto, networktime)
                If networktime = Nothing Then Threading.Thread.Sleep(200)
            Loop While networktime = Nothing And waited.ElapsedMilliseconds < 10000
            Assert.InRange((networktime - server.Add(waited.Elapsed).AddHours(2)).TotalSeconds, -5, 1)
            Assert.InRange((Now - networktime).TotalSeconds, 0, 5)
        Finally
            If Not chronyd.HasExited Then chronyd.Kill()
            PutClockBack(kept)
            config.datetime.timeserver = ""
            config.datetime.localtimeoffset = TimeSpan.Zero
        End Try
    End Sub

End Class
