' Tests of the maintenance and help jobs through their screens: diagnostics (logging temperature data, moving the
' logs to USB), the information report with the software versions the start collects, and the LED set-up from
' Service Settings.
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

    ' Transfer Logs to USB with files but no subfolders in the log folder: they are copied into a new dated folder
    ' on the stick, and kept on the instrument when its clearing is declined.
    <Fact>
    Public Sub LogFilesWithoutSubfoldersAreTransferredToTheStick()
        Dim logs As String = AppFolder & "/User/Logs"
        If IO.Directory.Exists(logs) Then IO.Directory.Delete(logs, True)
        IO.Directory.CreateDirectory(logs)
        IO.File.WriteAllText(logs & "/A1_PeltierCycleTest.csv", "log")
        IO.Directory.CreateDirectory("/USBDisk1")
        Try
            Using answers As New UsbDataTests.Answers(8), menu As New MenuMaintenanceDiagnostics
                UsbDataTests.Run(menu, "movelogfilestousb")
                Assert.StartsWith("Files transferred to USB.", answers.Messages.Single())
            End Using
            Dim dated As String = IO.Directory.GetDirectories("/USBDisk1/PA12345/Logs").Single()
            Assert.Equal("log", IO.File.ReadAllText(dated & "/A1_PeltierCycleTest.csv"))
            Assert.True(IO.File.Exists(logs & "/A1_PeltierCycleTest.csv"))
        Finally
            IO.Directory.Delete("/USBDisk1", True)
            IO.Directory.Delete(logs, True)
        End Try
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
