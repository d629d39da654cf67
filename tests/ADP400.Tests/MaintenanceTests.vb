' Tests of the maintenance and help jobs through their screens: diagnostics (logging temperature data), the
' information report with the software versions the start collects, and the LED set-up from Service Settings.
Public Class MaintenanceTests
    Implements IDisposable
    Private ReadOnly keeploggedin As Integer = UsbDataTests.Prepare()

    Public Sub Dispose() Implements IDisposable.Dispose
        users.keeploggedin = keeploggedin
    End Sub

    ' Log Diagnostic Data is chosen from its list and saved at once; A leaves the menu from that item.
    <Fact>
    Public Sub DiagnosticsLogsTemperatureDataOnAndOffAndQuits()
        Using menu As New MenuMaintenanceDiagnostics
            menu.setuptext(True)
            For Each choice As Byte In {1, 0}
                menus.curpos = 3
                menus.action = classmenu.menuaction.selected
                Using New UsbDataTests.Answers(choice)
                    menu.menuactions()
                End Using
                config.service.recordtempdata = 9
                config.loadfromdatabase()
                Assert.Equal(choice, config.service.recordtempdata)
            Next
            menus.action = classmenu.menuaction.quit
            menu.menuactions()
            Assert.Equal(DialogResult.Cancel, menu.DialogResult)
        End Using
    End Sub

    ' Help > Information > Print: the report gives each part's version code once the start has collected them
    ' (the controller's from its version read at power-up).
    <Fact>
    Public Sub InformationReportGivesTheSoftwareVersions()
        Dim printout As String = Environment.GetEnvironmentVariable("ADP400_PRINTER")
        IO.File.Delete(printout)
        config.record.mode = 1
        config.record.printer = 2
        Using sim As New DeviceSim()
            Try
                Declare_RFM340_DLL.Initialise()
                AssignComPort()
                ComPortTEC.Close() ' one an earlier start left open leads to its stopped simulator
                Assert.True(tec.teccontrol.setup())
                instrument.softwareinfo.CollectData()
                Using answers As New UsbDataTests.Answers(8), screen As New MenuHelpInfoData
                    UsbDataTests.Run(screen, "printreport")
                End Using
            Finally
                ComPortTEC.Close()
            End Try
        End Using
        Dim text As String = IO.File.ReadAllText(printout)
        Assert.DoesNotContain("??", text)
        For Each code As String In {"ADP400-", "22-674-", "22-672-", "SIMTEC-", "22-671-"}
            Assert.Contains(code, text)
        Next
    End Sub

    ' Service Settings' last item runs the LED set-up (aim 0.5) and keeps the sensor's new LED current.
    <Fact>
    Public Sub LedSetupRunsFromServiceSettings()
        IO.File.Delete(IO.Path.Combine(AppFolder, "devicesim.state"))
        Using sim As New DeviceSim()
            Try
                AssignComPort()
                ComPol.Open()
                pol.ledcurrent = 0
                Using answers As New UsbDataTests.Answers(), menu As New MenuServiceSettings
                    menu.setuptext(True)
                    menus.curpos = 10
                    menus.action = classmenu.menuaction.selected
                    menu.menuactions()
                End Using
                Assert.Equal(100, CInt(pol.ledcurrent))
            Finally
                ComPol.Close()
            End Try
        End Using
    End Sub

End Class
