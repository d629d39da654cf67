' Tests of the calibration jobs (Main Menu → Calibration): span, undo, the report and the span warning, through
' the program's own routines and screens against DeviceSim.
Imports System.Reflection

Public Class CalibrationTests
    Implements IDisposable

    Private ReadOnly sim As DeviceSim

    Public Sub New()
        sim = PowerUp()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        PowerDown(sim)
        config.record.mode = 0
        config.record.printer = 0
        config.calib.warningfreq = 0
    End Sub

    ' The start as far as the jobs need it: the stores as the power-up steps load them, the sensor on, the RFID
    ' reader's link open.
    Friend Shared Function PowerUp() As DeviceSim
        LayDatabases()
        optics.phaseavgzerooff = 0   'no zero yet, as at the program's start
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        instrument.load()
        optics.calib.load()
        methods.loadfromdatabase()
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        config.loadfromdatabase()
        users.loadfromdatabase()
        methods.initselectedmethod()
        createpeltiericons()
        If ComRFID IsNot Nothing AndAlso ComRFID.IsOpen Then ComRFID.Close()
        Dim sim As New DeviceSim()
        polsensor.AssignComPort()
        ComPol.Open()
        switchpolon()
        RFID_Com_Setup()
        Return sim
    End Function

    ' Closes the links the jobs opened, so that the next simulator's are opened afresh.
    Friend Shared Sub PowerDown(ByVal sim As DeviceSim)
        For Each port As IO.Ports.SerialPort In {ComPol, ComRFID}
            If port IsNot Nothing AndAlso port.IsOpen Then port.Close()
        Next
        sim.Dispose()
    End Sub

    ' Works the modal screens a job opens, one step each as it comes up: "Msgpopup:C" presses soft key C on a
    ' message popup, "PasswordEntry:123D" types 123 and presses D. Each popup's message is kept.
    Friend Shared Function Drive(ByVal messages As List(Of String), ParamArray steps() As String) As Timer
        Dim driver As New Timer With {.Interval = 200}
        Dim done As Integer = 0
        Dim shown As New Showings
        AddHandler driver.Tick, Sub()
                                    If done = steps.Length Then Exit Sub
                                    Dim screen() As String = steps(done).Split(":"c)
                                    For Each f As Form In Application.OpenForms
                                        If f.GetType.Name.EndsWith(screen(0)) AndAlso shown.Ready(f) Then
                                            done += 1
                                            If TypeOf f Is frmOBDAREX_Msgpopup Then messages.Add(msgpopup.message)
                                            For Each key As Char In screen(1)
                                                If Char.IsDigit(key) Then
                                                    f.GetType.GetMethod("menu_KeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f, New KeyPressEventArgs(key)})
                                                Else
                                                    f.GetType.GetMethod("picboxSoft" & key & "_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, Nothing})
                                                End If
                                            Next
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        driver.Start()
        Return driver
    End Function

    ' The span divides the aim by the sample's uncalibrated reading.
    <Fact>
    Public Sub SpanSetsTheSpanConstantFromTheSample()
        sim.Send("rotation 32")
        optics.executespan(33.6)
        Assert.Equal(33.6 / 32, optics.calib.current.spanconst, 3)
        Assert.Equal(Today, optics.calib.current.lastspanday.Date)
        Assert.StartsWith("33.6", optics.calib.current.lastspandetails)
    End Sub

    ' Undo (item 2) asks "Are you sure?": Yes (C) puts the previous calibration back, No (D) keeps it.
    <Fact>
    Public Sub UndoOnYesRestoresThePreviousSpan()
        optics.calib.backup()
        optics.calib.current.spanconst = 1.05
        optics.calib.save()
        Dim messages As New List(Of String)
        Dim driver As Timer = Drive(messages, "Msgpopup:D", "Msgpopup:C")
        IdleExitOff()   'a power-up reloads it
        Using screen As New MenuCalibration
            screen.setuptext(True)
            For Each answer As Double In {1.05, 1.0}
                menus.curpos = 1
                menus.action = classmenu.menuaction.selected
                screen.menuactions()
                Assert.Equal(answer, optics.calib.current.spanconst, 6)
            Next
        End Using
        driver.Stop()
        Assert.Equal(2, messages.Count)
        optics.calib.load()
        Assert.Equal(1.0, optics.calib.current.spanconst, 6)
        Assert.Equal(1, optics.calib.count)
    End Sub

    ' The report (D on the report screen) prints the last span with its date in the display format.
    <Fact>
    Public Sub ReportPrintsTheLastSpan()
        Dim printout As String = Environment.GetEnvironmentVariable("ADP400_PRINTER")
        IO.File.Delete(printout)
        config.record.mode = enumrecordmode.immediate
        config.record.printer = 2
        optics.calib.current.lastspandate = New Date(2026, 3, 5).ToString(config.datetime.dateformatstring(0)) & " 14:30"
        Dim messages As New List(Of String)
        Dim driver As Timer = Drive(messages, "Msgpopup:A")
        IdleExitOff()   'a power-up reloads it
        Using screen As New MenuCalibrationReport
            For Each handler As String In {"MenuCalibrationReport_GotFocus", "picboxSoftD_Click"}
                screen.GetType.GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(screen, {Nothing, Nothing})
            Next
        End Using
        driver.Stop()
        Dim text As String = IO.File.ReadAllText(printout)
        Assert.Contains("Calibration Report", text)
        Assert.Contains("Last Span:" & vbCrLf & " Date:" & vbCrLf & "  05/03/2026 14:30" & vbCrLf, text)
        Assert.Single(messages)
    End Sub

    ' A span older than the warning interval is overdue, also after a restart reloads both.
    <Fact>
    Public Sub SpanPastTheWarningIntervalIsOverdueAfterAReload()
        config.calib.warningfreq = 1
        config.calib.save(True)
        optics.calib.current.lastspanday = Now.AddDays(-5)
        optics.calib.current.lastspandate = optics.calib.current.lastspanday.ToString(config.datetime.dateformatstring(0)) & " 08:00"
        optics.calib.save()
        config.loadfromdatabase()
        optics.calib.load()
        Assert.Equal(1, config.calib.warningfreq)
        Assert.Equal(Today.AddDays(-5).AddHours(8), optics.calib.current.lastspanday)
        Assert.True(config.calib.overdue(optics.calib.current.lastspanday))
    End Sub

    ' An instrument never spanned (its span date "--/--/-- --:--", as shipped) counts the warning interval from the
    ' load, so the span is not overdue at once.
    <Fact>
    Public Sub NeverSpannedIsNotOverdueAtOnce()
        config.calib.warningfreq = 1
        optics.calib.current.lastspanday = Date.MinValue
        optics.calib.load()
        Assert.Equal("--/--/-- --:--", optics.calib.current.lastspandate)
        Assert.False(config.calib.overdue(optics.calib.current.lastspanday))
    End Sub

End Class
