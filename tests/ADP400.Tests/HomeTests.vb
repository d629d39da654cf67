' The jobs of the home screen, from power-up as the instrument starts: zero, a timed multi-reading run,
' selecting a method and switching off. Keys reach the screens as the keypad's do, through their key events.
Imports System.Reflection

Public Class HomeTests

    Friend Shared ReadOnly Property Screens As Global.ADP400.My.MyProject.MyForms
        Get
            Return Global.ADP400.My.MyProject.Forms
        End Get
    End Property

    ' Powers up on fresh databases with the sensor on, shows home and runs the steps once it is up.
    Friend Shared Sub OnHome(ByVal steps As Action(Of frmMeasurementDisplay, DeviceSim))
        LayDatabases()
        PowerDown()
        Using sim As New DeviceSim()
            polsensor.autozero = polsensor.AUTOZERODETECT   'as at the program's start
            Try
                Declare_RFM340_DLL.Initialise()
                Declare_RFM340_DLL.Hardware_Open()
                polsensor.AssignComPort()
                Screens.frmPowerUpLoading.ShowDialog()
                globals.init7segbitmaps()
                config.read.response = 0   'fast (Setup > Reading), so a reading is stable after 2 s
                polsensor.switchpolon()
                Dim home = Screens.frmMeasurementDisplay   'made after power-up, as the program makes it
                WhenShown(home, Sub()
                                    WaitFor(Function() polsensor.autozero = 2)
                                    Dim settled As Stopwatch = Stopwatch.StartNew()   'home swallows soft key A for a second after it opens
                                    WaitFor(Function() settled.ElapsedMilliseconds > 1000)
                                    steps(home, sim)
                                    If home.Visible Then home.formLeaving() : home.Close()
                                End Sub)
                home.ShowDialog()
            Finally
                PowerDown()
                config.read.response = 1
            End Try
        End Using
    End Sub

    ' Ends what a start left running (the controller's thread, the sensor's readings), closes the ports and
    ' drops the power-up and home screens (they count their steps), so the next start begins as the program's.
    Private Shared Sub PowerDown()
        tec.teccontrol.finish = True
        polsensor.pol.pause = True
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do While (tec.teccontrol.running Or polsensor.pol.status = polsensor.classPol.statuses.running) And waited.ElapsedMilliseconds < 3000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        For Each port As IO.Ports.SerialPort In {ComPol, ComPortTEC, ComRFID}
            If port IsNot Nothing AndAlso port.IsOpen Then port.Close()
        Next
        Screens.frmPowerUpLoading = Nothing
        Screens.frmMeasurementDisplay = Nothing
    End Sub

    ' Runs the steps on the form's own message loop once the form has shown for a moment (as a user reacts).
    Friend Shared Sub WhenShown(ByVal form As Form, ByVal steps As Action)
        Dim timer As New Timer With {.Interval = 300}
        Dim shown As New Showings
        AddHandler timer.Tick, Sub()
                                   If shown.Ready(form) Then
                                       timer.Dispose()
                                       steps()
                                   End If
                               End Sub
        timer.Start()
    End Sub

    ' Lets the screens run (timers, the sensor thread) until the condition holds, 20 s at most.
    Friend Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Assert.True(LoginTests.WaitFor(condition, 20))
    End Sub

    Friend Shared Sub Press(ByVal form As Form, ByVal key As Keys, Optional ByVal heldms As Integer = 0)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {New KeyEventArgs(key)})
        Dim held As Stopwatch = Stopwatch.StartNew()
        WaitFor(Function() held.ElapsedMilliseconds >= heldms)
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {New KeyEventArgs(key)})
    End Sub

    Friend Shared Sub Type(ByVal form As Form, ByVal text As String)
        For Each c As Char In text
            GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {New KeyPressEventArgs(c)})
        Next
    End Sub

    ' What the home screen's soft key (0 = A … 3 = D) offers.
    Friend Shared Function Key(ByVal home As frmMeasurementDisplay, ByVal index As Integer) As String
        Return CType(GetType(frmMeasurementDisplay).GetField("softKeys", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home), String())(index)
    End Function

    Private Shared Function LogRows(ByVal where As String) As Long
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "<syslog-db-password>")
        LogRows = SQL.Count("syslog", "i", where)
        SQL.DB_Open(False)
    End Function

    <Fact>
    Public Sub ZeroOnHomeZeroesTheReadingAndIsLogged()
        OnHome(Sub(home, sim)
                   sim.Send("rotation 5")
                   WaitFor(Function() Math.Abs(optics.result.reading - 5) < 0.001 And Key(home, 0) = lang.names(6))
                   Press(home, Keys.F1)
               End Sub)
        Assert.Equal(0.0, optics.result.reading, 3)
        Assert.Equal(1L, LogRows("type=" & CInt(classsyslog.types.zero) & " AND text='Zero (-)'"))
        optics.calib.load()
        Assert.StartsWith(Now.ToString(config.datetime.dateformatstring(0)), optics.calib.current.lastzerodate)
    End Sub

    <Fact>
    Public Sub TimedMultiRunPrintsTheStatisticsOfItsReadings()
        Dim printout As String = Environment.GetEnvironmentVariable("ADP400_PRINTER")
        IO.File.Delete(printout)
        Dim shipped As New classconfig.classrecord
        OnHome(Sub(home, sim)
                   config.record.copycontents(shipped)
                   config.record.mode = enumrecordmode.multi
                   config.record.printer = 2
                   config.record.multiduration = 0
                   config.record.multiinterval = 2
                   sim.Send("rotation 10")
                   WaitFor(Function() Math.Abs(optics.result.reading - 10) < 0.001 And Key(home, 1) <> "")
                   WhenShown(Screens.frmMulti, Sub() Type(Screens.frmMulti, "3"))
                   WhenShown(Screens.frmMultiResults, Sub()
                                                           sim.Send("rotation 12")
                                                           WaitFor(Function() IO.File.ReadAllText(printout).Contains("12.00"))
                                                           Press(Screens.frmMultiResults, Keys.F4)
                                                           Press(Screens.frmMultiResults, Keys.F1)
                                                       End Sub)
                   Press(home, Keys.F2)
               End Sub)
        Dim text As String = IO.File.ReadAllText(printout)
        Assert.Matches("Mean:\s+11\.00\s+Std dev:\s+1\.414\s+Min:\s+10\.00\s+Max:\s+12\.00\s+Spread:\s+2\.00", text)
        shipped.copycontents(config.record)
    End Sub

    <Fact>
    Public Sub MethodPickedFromTheListOnHomeBecomesCurrent()
        OnHome(Sub(home, sim)
                   Dim method As New classmethods.classmethod
                   methods.copycontents(methods.items(0), method)
                   method.name = "sucrose"
                   method.scale = "iss (°z)"
                   methods.add(method)
                   methods.usemethods = 1
                   WaitFor(Function() Key(home, 2) = lang.keyrefs(3))
                   WhenShown(Screens.frmOBDAREX_ListDialog, Sub() Press(Screens.frmOBDAREX_ListDialog, Keys.D3))
                   Press(home, Keys.F3)
                   WaitFor(Function() optics.result.method.name = "sucrose")
               End Sub)
        Assert.Equal("sucrose", methods.selectedmethod.name)
        Assert.Equal("iss (°z)", optics.result.method.scale)
        methods.usemethods = 0
        methods.selected = 0
    End Sub

    <Fact>
    Public Sub HoldingAAndConfirmingSwitchesOff()
        Dim result As DialogResult
        OnHome(Sub(home, sim)
                   WhenShown(Screens.frmOBDAREX_Msgpopup, Sub() Press(Screens.frmOBDAREX_Msgpopup, Keys.F3))
                   Press(home, Keys.F1, 2500)
                   result = home.DialogResult
               End Sub)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal(1L, LogRows("text='Instrument switched OFF.'"))
    End Sub

End Class
