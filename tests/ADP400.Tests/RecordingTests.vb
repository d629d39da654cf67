' Tests of the output settings (Setup > Recording): the screen and its Traceability and Ports screens,
' driven as their keys drive them, and the saved results' printer choice.
Imports System.Reflection

Public Class RecordingTests

    ' Picks the item of that name, as the cursor keys would, and runs the screen's action on it.
    Private Shared Sub Act(ByVal screen As Form, ByVal name As String, ByVal action As classmenu.menuaction)
        For i As Integer = 0 To menus.count - 1
            If menus.item(i).name = name Then menus.curpos = i
        Next
        menus.action = action
        screen.GetType.GetMethod("menuactions").Invoke(screen, Nothing)
    End Sub

    ' Record mode, traceability and a port changed on the three screens: each is saved, and the
    ' record settings are logged once, though changed on two screens.
    <Fact>
    Public Sub OutputSettingsAreSavedAndLoggedOnce()
        LayDatabases("CONFIG.SDF")
        LayDatabases("syslog.sdf")
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        config.loadfromdatabase()
        Dim forms = Global.ADP400.My.MyProject.Forms
        Dim trace As EventHandler = Sub()
                                        config.glp.loguser = 2
                                        Act(forms.MenuSetupRecordingTrace, "", classmenu.menuaction.quit)
                                    End Sub
        Dim ports As EventHandler = Sub()
                                        config.record.printeripaddress = Net.IPAddress.Parse("127.0.0.9")
                                        Act(forms.MenuSetupRecordingPorts, "", classmenu.menuaction.quit)
                                    End Sub
        AddHandler forms.MenuSetupRecordingTrace.Shown, trace
        AddHandler forms.MenuSetupRecordingPorts.Shown, ports
        Try
            Using recording As New MenuSetupRecording
                AddHandler recording.Shown, Sub()
                                                Act(recording, lang.names(46), classmenu.menuaction.up)
                                                Act(recording, lang.names(46), classmenu.menuaction.up)
                                                Act(recording, lang.names(34), classmenu.menuaction.selected)
                                                Act(recording, lang.names(302), classmenu.menuaction.selected)
                                                Act(recording, "", classmenu.menuaction.quit)
                                            End Sub
                recording.ShowDialog()
            End Using
            config.loadfromdatabase()
            Assert.Equal(CByte(2), config.record.mode)
            Assert.Equal(CByte(2), config.glp.loguser)
            Assert.Equal("127.0.0.9", config.record.printeripaddress.ToString)
            Dim logged As New List(Of String)
            For i As Integer = 0 To CInt(syslog.count("")) - 1
                syslog.load(i)
                logged.Add(syslog.text)
            Next
            Assert.Equal({"Traceability settings changed.", "Record settings changed."}, logged)
        Finally
            RemoveHandler forms.MenuSetupRecordingTrace.Shown, trace
            RemoveHandler forms.MenuSetupRecordingPorts.Shown, ports
            LayDatabases("CONFIG.SDF")
            config.loadfromdatabase()
        End Try
    End Sub

    ' Saved Results > Options > printer (the log printer, beside a USB printer for readings): an FTDI printer that is
    ' open stays open and assigned when a network printer is picked and its address cancelled, and FTDI picked again.
    <Fact>
    Public Sub FtdiLogPrinterIsKeptWhenANetworkAddressIsCancelled()
        Dim keep As Integer = UsbDataTests.Prepare()
        config.record.printer = 2
        config.record.logprinter = 1
        instrument.ftdiprintserialno = "FT1234"
        ftdi_print_handle = 7
        Try
            Using New UsbDataTests.Answers(4, 1, 1)   'network, its address cancelled (A), FTDI
                selectprinter(config.record.logprinter, config.record.logprinteripaddress, lang.names(273), False)
            End Using
            Assert.Equal(CByte(1), config.record.logprinter)
            Assert.Equal(7L, ftdi_print_handle)
            Assert.Equal("FT1234", instrument.ftdiprintserialno)
        Finally
            ftdi_print_handle = 0
            users.keeploggedin = keep
            LayDatabases("instrument.sdf")
            instrument.load()
            config.loadfromdatabase()
        End Try
    End Sub

End Class
