' Tests of the temperature control of the Peltier model (tec.vb) against the controller on COM1
' (DeviceSim): control on and off as Setup > System > Temperature switches it, and the Service
' Tools' Peltier cycle test.
Imports System.Reflection

Public Class TemperatureTests
    Implements IDisposable

    Private ReadOnly sim As DeviceSim

    ' As power-up does for the Peltier model: the stores, then the controller set up (control off).
    ' A power-up another test ran leaves its TEC thread and port behind: both are stopped first.
    Public Sub New()
        If tec.ComPortTEC.IsOpen Then StopTec()
        LayDatabases("CONFIG.SDF")
        LayDatabases("instrument.sdf")
        LayDatabases("sensor.sdf")
        sim = New DeviceSim()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        config.loadfromdatabase()
        instrument.load()
        tec.tempconsts.load()
        methods.loadfromdatabase()
        methods.selected = 0
        Assert.True(tec.teccontrol.setup())
    End Sub

    ' Control off as the screen leaves it, the thread stopped, the port closed.
    Public Sub Dispose() Implements IDisposable.Dispose
        config.temp.mode = 0
        Switch()
        StopTec()
        sim.Dispose()
        LayDatabases("CONFIG.SDF")
        config.loadfromdatabase()
        methods.loadfromdatabase()
    End Sub

    ' As power-up and the start do: the TEC thread started, the method and its setpoint selected,
    ' then control switched on.
    Private Shared Sub ControlOn(ByVal settemp As Single)
        methods.items(0).settemp = settemp
        tec.teccontrol.teccontrol = False   'off until switched on, as at power-up: an earlier test's start may have left it on
        tec.teccontrol.start()
        Threading.Thread.Sleep(1500)   'the thread's first tick takes it as off, so switching on sets this controller on
        methods.initselectedmethod()
        Switch()
    End Sub

    ' What Setup > System > Temperature does once its mode is picked; the TEC thread is paused
    ' meanwhile, as at the start.
    Private Shared Sub Switch()
        tec.teccontrol.pause = True
        Threading.Thread.Sleep(1000)
        tec.startstoppeltier()
        tec.teccontrol.pause = False
    End Sub

    ' Control on drives the controller towards the selected method's setpoint; off lets it fall back.
    <Fact>
    Public Sub ControlFollowsTheMethodSetpointAndStopsWhenOff()
        ControlOn(30)
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do Until tec.teccontrol.tempdegc(TPPCONT) > 23.0! OrElse waited.ElapsedMilliseconds > 30000
            Threading.Thread.Sleep(250)
        Loop
        Assert.Equal(30.0!, tec.teccontrol.setpoint)
        Assert.InRange(tec.teccontrol.tempdegc(TPPCONT), 23.0!, 30.0!)
        config.temp.mode = 0
        Switch()
        Threading.Thread.Sleep(2000)
        Dim off As Single = tec.teccontrol.tempdegc(TPPCONT)
        Threading.Thread.Sleep(2000)
        Assert.InRange(tec.teccontrol.tempdegc(TPPCONT), 22.0!, off - 0.5!)
    End Sub

    ' A cycle test with both setpoints at the temperature the sample holds already (short): each is
    ' reached and held, and the test passes.
    <Fact>
    Public Sub PeltierCycleTestReachesBothSetpoints()
        ControlOn(22)
        Dim logs As String = AppFolder & "/User/Logs"
        IO.Directory.CreateDirectory(logs)
        Array.ForEach(IO.Directory.GetFiles(logs, "*_PeltierCycleTest.csv"), AddressOf IO.File.Delete)
        Using cycle As New MenuServiceToolsPeltiercycleTest With {.lowersetpoint = 22, .uppersetpoint = 22, .lowerdurationmins = 0,
                                                                   .upperdurationmins = 0, .noofcycles = 1, .tickinitialdurationsecs = 0}
            Dim results As Control = cycle.Controls.Find("panelResultsA", True)(0)
            Dim shown As String = ""
            Dim waited As Stopwatch = Stopwatch.StartNew()
            Dim quit As New Timer With {.Interval = 500}
            AddHandler quit.Tick, Sub()
                                      If results.Visible Then shown = cycle.Controls.Find("labResult", True)(0).Text
                                      If results.Visible Or waited.Elapsed.TotalSeconds > 90 Then
                                          quit.Stop()
                                          cycle.GetType.GetMethod("picboxSoftA_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cycle, {Nothing, Nothing})
                                      End If
                                  End Sub
            quit.Start()
            cycle.ShowDialog()
            Assert.Equal("Pass", shown)
        End Using
        Dim log As String = IO.File.ReadAllText(IO.Directory.GetFiles(logs, "*_PeltierCycleTest.csv")(0))
        Array.ForEach(IO.Directory.GetFiles(logs, "*_PeltierCycleTest.csv"), AddressOf IO.File.Delete)
        Assert.Equal(2, log.Split({"Setpoint 22 reached"}, StringSplitOptions.None).Length - 1)
    End Sub

    ' The Peltier check when the block does not reach 20 C within its 5 minutes: the check ends and shows Fail.
    <Fact>
    Public Sub PeltierCheckFailsWhenTwentyIsNotReached()
        Using check As New MenuServiceToolsPeltiercheck
            check.timerCheckProgress.Enabled = False
            check.timerUpdateHeader.Enabled = False
            UsbDataTests.Run(check, "timerCheckProgress_Tick", Nothing, EventArgs.Empty)   'starts waiting for tick at 20 C
            ' 6 minutes spent waiting (the controller's block stays at the room's temperature).
            Dim waited As New Stopwatch
            GetType(Stopwatch).GetField("elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(waited, 6L * 60 * Stopwatch.Frequency)
            GetType(MenuServiceToolsPeltiercheck).GetField("sw", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(check, waited)
            UsbDataTests.Run(check, "timerCheckProgress_Tick", Nothing, EventArgs.Empty)
            UsbDataTests.Run(check, "timerCheckProgress_Tick", Nothing, EventArgs.Empty)
            Assert.Equal("Fail", check.labResult.Text)
            Assert.Equal("Failed to reach 20", check.labFaults.Text.Trim())
        End Using
    End Sub

End Class
