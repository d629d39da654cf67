' Tests of the data jobs on a USB stick (a /USBDisk1 folder) and in the instrument's memory: the Data menu's
' copy, move and export, clone from USB, backup now and the restores, through the screens that run them.
Imports System.IO
Imports System.Reflection

Public Class UsbDataTests
    Implements IDisposable
    Private Const Stick As String = "/USBDisk1"
    Private ReadOnly keeploggedin As Integer = Prepare()

    ' Answers the modal screens a job opens, in turn, as a user would: a popup with the key given (1, 2, 4, 8 for
    ' A to D), a list with the item given; keeps each popup's message. The LED set-up is quit once it has finished.
    Friend Class Answers
        Implements IDisposable
        Public ReadOnly Messages As New List(Of String)
        Private ReadOnly keys As Queue(Of Integer)
        Private WithEvents timer As New Timer With {.Interval = 50}
        Private closing As Boolean

        Public Sub New(ParamArray answers() As Integer)
            keys = New Queue(Of Integer)(answers)
            timer.Enabled = True
        End Sub

        ' A screen closes when its loop next takes a message, so the answer closes it through one.
        Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
            Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(o) o.Visible)
            If closing OrElse f Is Nothing Then Return
            If TypeOf f Is frmOBDAREX_Msgpopup Then
                Messages.Add(msgpopup.message)
                msgpopup.result = keys.Dequeue()
            ElseIf TypeOf f Is frmOBDAREX_ListDialog Then
                alist.curpos = keys.Dequeue()
                alist.action = classalist.actionresult.selected
            ElseIf TypeOf f Is MenuServiceSettingsLEDAuto OrElse TypeOf f Is frmOBDAREX_IPEntry Then   'A: cancel
                f.BeginInvoke(New MethodInvoker(Sub() Run(f, "picboxSoftA_Click", Nothing, Nothing)))
                Return
            Else
                Return
            End If
            closing = True
            f.BeginInvoke(New MethodInvoker(Sub()
                                                f.DialogResult = DialogResult.OK
                                                closing = False
                                            End Sub))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            timer.Dispose()
        End Sub
    End Class

    Friend Shared Function Run(ByVal screen As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return screen.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(screen, args)
    End Function

    ' Lays the databases and loads what the screens read. The screens driven here are never shown, so nothing would
    ' stop their idle-exit timers: that time is set to 0 and the one before is returned, to be put back.
    Friend Shared Function Prepare() As Integer
        Dim keep As Integer = users.keeploggedin
        LayDatabases()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        instrument.load()
        config.loadfromdatabase()
        users.loadfromdatabase()
        IdleExitOff()
        Return keep
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        users.keeploggedin = keeploggedin
    End Sub

    ' The Data menu's item (2 copy, 3 move, 4 export) selected by the administrator.
    Private Shared Sub DataMenu(ByVal item As Integer)
        Dim loggedin As Integer = users.loggedin
        users.loggedin = 2
        Using menu As New MenuData
            menu.setuptext(True)
            menus.curpos = item
            menus.action = classmenu.menuaction.selected
            menu.menuactions()
        End Using
        users.loggedin = loggedin
    End Sub

    ' A copy keeps the user files and a move takes them off the instrument, but for the customisation
    ' (the report logo); each lands in its dated folder.
    <Fact>
    Public Sub AllDataIsCopiedThenMovedToTheStick()
        Dim pdf As String = AppFolder & "/User/PDFs/2026/01/report.pdf", logo As String = AppFolder & "/User/Customisation/headerlogo.bmp"
        Directory.CreateDirectory(Path.GetDirectoryName(pdf))
        File.WriteAllText(pdf, "pdf")
        Directory.CreateDirectory(Path.GetDirectoryName(logo))
        File.WriteAllText(logo, "logo")
        Directory.CreateDirectory(Stick)
        Try
            DataMenu(2)
            Assert.True(File.Exists(pdf))
            DataMenu(3)
            Assert.False(File.Exists(pdf))
            Assert.True(File.Exists(logo))
            For Each job As String In {"Copied Files", "Moved Files"}
                Dim dated As String = Directory.GetDirectories(Stick & "/PA12345/" & job).Single()
                Assert.Equal("pdf", File.ReadAllText(dated & "/PDFs/2026/01/report.pdf"))
            Next
        Finally
            Directory.Delete(Stick, True)
            File.Delete(logo)
        End Try
    End Sub

    ' Export asks whether to clear the exported results (D: no), then writes the saved results and the system log.
    <Fact>
    Public Sub SavedResultsAndSyslogAreExportedToTheStick()
        optics.result.batch = "B-USB"
        optics.result.datenum = Now
        optics.result.savetodatabase()
        Directory.CreateDirectory(Stick)
        Try
            Using New Answers(8)
                DataMenu(4)
            End Using
            Dim files() As String = Directory.GetFiles(Directory.GetDirectories(Directory.GetDirectories(Stick & "/PA12345/Exported").Single()).Single())
            Assert.Contains("B-USB", File.ReadAllText(files.Single(Function(f) f.EndsWith("_savedresults.csv"))))
            Assert.Single(files, Function(f) f.EndsWith("_syslog.csv"))
            Assert.Equal(1L, optics.result.noofsavedresults())
        Finally
            Directory.Delete(Stick, True)
        End Try
    End Sub

    ' Backup now needs one stick: none or two are each said and give False; one gets the databases and the date.
    <Fact>
    Public Sub BackupNowWantsOneStick()
        config.maint.backupdestination = 0
        Using answers As New Answers(1, 1, 1)
            Assert.False(config.maint.backupnow(Nothing))
            Directory.CreateDirectory(Stick)
            Directory.CreateDirectory("/USBDisk2")
            Assert.False(config.maint.backupnow(Nothing))
            Directory.Delete("/USBDisk2")
            Assert.True(config.maint.backupnow(Nothing))
            Assert.Equal({lang.dialogsnext(218, 1), lang.dialogsnext(224, 2)}, answers.Messages.Take(2))
            Assert.StartsWith("The settings were last backed up on ", answers.Messages(2))
        End Using
        Try
            Assert.True(File.Exists(Directory.GetDirectories(Stick & "/PA12345/Backups").Single() & "/CONFIG.SDF"))
            config.maint.backuplast = New Date(1900, 1, 1)
            config.loadfromdatabase()
            Assert.Equal(Today, config.maint.backuplast.Date)
        Finally
            If Directory.Exists("/USBDisk2") Then Directory.Delete("/USBDisk2")
            Directory.Delete(Stick, True)
        End Try
    End Sub

    ' A backup on the stick, then one in memory, each brought back by the power-up restore (its list: usb, ftp).
    <Fact>
    Public Sub BackupsAreRestoredFromTheStickAndFromMemory()
        Dim memory As String = AppFolder & "/User/Backups"
        If Directory.Exists(memory) Then Directory.Delete(memory, True)
        Directory.CreateDirectory(Stick)
        Try
            For Each destination As Byte In {0, 1}
                config.maint.backupdestination = destination
                config.record.multiinterval = 45
                config.record.save()
                Using New Answers(1)
                    Assert.True(config.maint.backupnow(Nothing))
                End Using
                config.record.multiinterval = 10
                config.record.save()
                Using answers As New Answers(If(destination = 0, {0, 0, 0, 1}, {1, 0, 1}))
                    Using screen As New frmPowerUpLoading
                        Run(screen, "restorememory")
                    End Using
                    Assert.Equal(lang.dialogs(523), answers.Messages.Single())
                End Using
                Assert.Equal(45, config.record.multiinterval)
            Next
        Finally
            Directory.Delete(Stick, True)
            Directory.Delete(memory, True)
        End Try
    End Sub

    ' Clone from USB (Setup > System): the settings of a backup on the stick replace the current ones, which are
    ' backed up first; the Peltier control restarts as the clone says.
    <Fact>
    Public Sub ConfigurationIsClonedFromTheStick()
        Directory.CreateDirectory(Stick)
        Using sim As New DeviceSim()
            Try
                ComPortTEC.Close() ' one an earlier start left open leads to its stopped simulator
                ComPortTEC.Open()
                config.record.multiinterval = 45
                config.record.save()
                Assert.True(usbdisk.backup())
                config.record.multiinterval = 10
                config.record.save()
                Using New Answers(4, 0, 0)
                    Using screen As New MenuSetupSystem
                        screen.setuptext(True)
                        menus.curpos = 3
                        Assert.False(Run(screen, "clonefromusb", screen.CreateGraphics()))
                    End Using
                End Using
                Assert.Equal(45, config.record.multiinterval)
                Assert.Equal(2, Directory.GetDirectories(Stick & "/PA12345/Backups").Length)
            Finally
                ComPortTEC.Close()
                Directory.Delete(Stick, True)
            End Try
        End Using
    End Sub

    ' The internal snapshot (Service Tools, or Left held at power-up): restoring it brings the calibration back,
    ' sends it to the sensor and sets the LED up again.
    <Fact>
    Public Sub InternalSnapshotIsRestored()
        File.Delete(Path.Combine(AppFolder, "devicesim.state"))
        Using sim As New DeviceSim()
            Try
                AssignComPort()
                ComPol.Open()
                optics.calib.load()
                Dim span As Double = optics.calib.current.spanconst
                backupsettings("snap")
                optics.calib.current.spanconst = span + 0.01
                optics.calib.save()
                Using answers As New Answers(0, 0, 4, 1)
                    backuprestoresettings()
                    Assert.StartsWith("Settings restored.", answers.Messages.Last())
                End Using
                Assert.Equal(span, optics.calib.current.spanconst, 6)
                pol.getinfo()
                Assert.Equal(span, pol.spancu, 6)
            Finally
                ComPol.Close()
                Directory.Delete(AppFolder & "/Databases/snap", True)
            End Try
        End Using
    End Sub

End Class
