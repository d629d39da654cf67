' Tests of the service screens (Service Menu, PIN 9129): Service Tools' debug mode, the distributors
' menu, factory defaults, hardware tests and the key-press statistics, driven as their keys drive them.
Imports System.Reflection

Public Class ServiceTests

    Private Shared Sub Press(ByVal screen As Form, ByVal key As Char)
        screen.GetType.GetMethod("picboxSoft" & key & "_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(screen, {Nothing, Nothing})
    End Sub

    Private Shared Sub Act(ByVal screen As Form, ByVal item As Integer, ByVal action As classmenu.menuaction)
        menus.curpos = item
        menus.action = action
        screen.GetType.GetMethod("menuactions").Invoke(screen, Nothing)
    End Sub

    ' Answers the dialogs a screen opens (list, number entry, message popup), one step a dialog.
    Private Shared Function Answer(ByVal ParamArray steps() As Action(Of Form)) As Timer
        Dim driver As New Timer With {.Interval = 200}
        Dim answered As Integer = 0
        Dim shown As New Showings
        AddHandler driver.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If answered < steps.Length AndAlso (TypeOf f Is frmOBDAREX_ListDialog OrElse
                                                TypeOf f Is frmOBDAREX_NumericalEntry OrElse TypeOf f Is frmOBDAREX_Msgpopup) AndAlso shown.Ready(f) Then
                                            answered += 1
                                            steps(answered - 1)(f)
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        driver.Start()
        Return driver
    End Function

    Private Shared Function Typed(ByVal value As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.Find("txtValue", True)(0).Text = value
                   Press(f, "D"c)
               End Sub
    End Function

    Private Shared Function Logged() As List(Of String)
        Dim texts As New List(Of String)
        For i As Integer = 0 To CInt(syslog.count("")) - 1
            syslog.load(i)
            texts.Add(syslog.text)
        Next
        Return texts
    End Function

    Private Shared Sub Prepare()
        LayDatabases("CONFIG.SDF")
        LayDatabases("syslog.sdf")
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        config.loadfromdatabase()
    End Sub

    Private Shared Sub Restore()
        LayDatabases("CONFIG.SDF")
        config.loadfromdatabase()
    End Sub

    ' Service Tools shows the debug mode on its Debug Mode item; one picked from its list is stored.
    <Fact>
    Public Sub DebugModePickedIsShownAndStored()
        Prepare()
        Try
            Using tools As New MenuServiceTools
                tools.setuptext(True)
                Assert.Equal("off", menus.item(4).value)
                Dim driver As Timer = Answer(Sub(f)
                                                 alist.curpos = classconfig.classservice.debugmodes.peltiersd
                                                 Press(f, "D"c)
                                             End Sub)
                Act(tools, 4, classmenu.menuaction.selected)
                driver.Stop()
                Assert.Equal("peltier sd", menus.item(4).value)
                Assert.Equal("", menus.item(3).value)
            End Using
            config.loadfromdatabase()
            Assert.Equal(classconfig.classservice.debugmodes.peltiersd, config.service.debugmode)
        Finally
            Restore()
        End Try
    End Sub

    ' The distributors menu (code 9137 in the Service Menu) stores the language code and batch case.
    <Fact>
    Public Sub DistributorsLanguageAndBatchCaseAreStored()
        Prepare()
        Try
            Using service As New MenuService
                service.setuptext(True)
                Dim driver As Timer = Answer(Typed("12"), Typed("3"))
                Act(service, 0, classmenu.menuaction.dma)
                driver.Stop()
            End Using
            config.loadfromdatabase()
            Assert.Equal(12L, config.service.distriblang)
            Assert.Equal(CByte(3), config.service.batchcaseopt)
        Finally
            Restore()
        End Try
    End Sub

    ' Defaulting the System group puts its settings back, logs it, and on the Peltier model the
    ' temperature is controlled again (the controller switched on), also after a restart. Defaulting
    ' it again with control on leaves the controller in control: the block stays at the setpoint.
    <Fact>
    Public Sub DefaultingSystemRestoresItAndKeepsTemperatureControl()
        Prepare()
        LayDatabases("instrument.sdf")
        instrument.load()
        tec.tempconsts.load()
        methods.loadfromdatabase()
        methods.selected = 0
        methods.items(0).settemp = 20
        methods.initselectedmethod()
        config.disp.backlight = 30
        config.disp.save()
        config.temp.mode = 0   'measure only, as Setup > System > Temperature leaves it
        tec.teccontrol.teccontrol = False
        Dim defaultsystem As Action = Sub()
                                          Using defaults As New MenuServiceToolsDefault With {.deflevel = 3}
                                              AddHandler defaults.Shown, Sub()
                                                                             Act(defaults, 2, classmenu.menuaction.selected)
                                                                             Act(defaults, 4, classmenu.menuaction.right)
                                                                             Act(defaults, 0, classmenu.menuaction.quit)
                                                                             Dim driver As Timer = Answer(Sub(f) Press(f, "C"c))
                                                                             Act(defaults, 2, classmenu.menuaction.quit)
                                                                             driver.Stop()
                                                                         End Sub
                                              defaults.ShowDialog()
                                          End Using
                                      End Sub
        Dim sim As DeviceSim = Nothing
        Try
            sim = New DeviceSim()   'the controller on COM1 and its thread, as power-up sets them up
            Assert.True(tec.teccontrol.setup())
            tec.teccontrol.start()
            Threading.Thread.Sleep(1500)   'its first tick takes control as off
            tec.teccontrol.pause = True   'the thread keeps off the port while the mode changes
            Threading.Thread.Sleep(1000)
            defaultsystem()
            tec.teccontrol.pause = False
            Assert.Equal(CByte(1), config.temp.mode)
            Assert.True(tec.teccontrol.teccontrol)
            config.loadfromdatabase()
            Assert.Equal(CByte(80), config.disp.backlight)
            Assert.Equal(CByte(1), config.temp.mode)
            Assert.Contains("Instrument defaulted (" & lang.names(18) & ").", Logged())
            Dim waited As Stopwatch = Stopwatch.StartNew()   'the thread sends auto power; the block falls to 20
            Do Until tec.teccontrol.tempdegc(TPPCONT) < 20.5! OrElse waited.ElapsedMilliseconds > 30000
                Threading.Thread.Sleep(250)
            Loop
            defaultsystem()   'control on already: the controller is left in control
            Threading.Thread.Sleep(10000)
            Assert.InRange(tec.teccontrol.tempdegc(TPPCONT), 10.0!, 20.5!)
        Finally
            tec.teccontrol.teccontrol = False
            StopTec()
            If sim IsNot Nothing Then sim.Dispose()
            methods.loadfromdatabase()
            Restore()
        End Try
    End Sub

    Private Shared Sub KeyUp(ByVal screen As Form, ByVal key As Keys)
        screen.GetType.GetMethod("menu_KeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(screen, {screen, New KeyEventArgs(key)})
    End Sub

    ' Statistics mode 2 set on Service Settings (which closes without statistics of its own): from
    ' then on the keys pressed on a screen are counted in the stats database when it closes.
    <Fact>
    Public Sub KeyPressesAreCountedOnceStatisticsMode2IsSet()
        Prepare()
        For Each name As String In IO.Directory.GetFiles(AppFolder & "/Databases")
            If IO.Path.GetFileName(name).ToLower = "stats.sdf" Then IO.File.Delete(name)
        Next
        Try
            Using settings As New MenuServiceSettings
                AddHandler settings.Shown, Sub()
                                               Dim driver As Timer = Answer(Typed("2"))
                                               Act(settings, 5, classmenu.menuaction.selected)
                                               driver.Stop()
                                               KeyUp(settings, Keys.F1)
                                           End Sub
                settings.ShowDialog()
            End Using
            Using settings As New MenuServiceSettings
                AddHandler settings.Shown, Sub()
                                               KeyUp(settings, Keys.F3)
                                               KeyUp(settings, Keys.F1)
                                           End Sub
                settings.ShowDialog()
            End Using
            Dim counts As String = ""
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\STATS.SDF", "")
            SQL.Get_Text_Generic("data", "keyactivity", "object LIKE 'ADP400.MenuServiceSettings%'", counts)
            SQL.DB_Open(False)
            ' softA, softB, softC, softD ... not held, then held.
            Assert.StartsWith("1,0,1,0,0,", counts)
        Finally
            Restore()
        End Try
    End Sub

    ' Service Tools > Hardware Tests with a tool that can't be started (here not executable): the error is
    ' returned and the program goes on (a started tool ends the program).
    <Fact>
    Public Sub HardwareTestsThatCannotStartTheToolReturnTheError()
        IO.File.WriteAllText(AppFolder & "/Temp/Hardware-Test.exe", "")
        Try
            Assert.Equal(5, RunAndShell.RunProgram("\SDMemory\ADP400\Temp\", "Hardware-Test.exe"))   'access denied
        Finally
            Environment.CurrentDirectory = AppFolder
            IO.File.Delete(AppFolder & "/Temp/Hardware-Test.exe")
        End Try
    End Sub

End Class
