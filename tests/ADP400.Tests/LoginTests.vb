' Tests of logging in and out: the PIN entry, pairing an RFID tag on the user's screen, the tag and the idle
' time on the home screen, through the program's own screens against DeviceSim.

Public Class LoginTests
    Implements IDisposable

    Private Const Tag As String = "0123456789"
    Private ReadOnly sim As DeviceSim
    Private ReadOnly operatorindex As Integer

    Public Sub New()
        sim = CalibrationTests.PowerUp()
        operatorindex = users.findname("operator")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CalibrationTests.PowerDown(sim)
        users.logoutuser()
        users.loadfromdatabase()
    End Sub

    ' Shows a fresh home screen, runs steps on it once it is up, then leaves it as the program does and waits
    ' till the sensor thread has paused. The closed screen is disposed so that its timers stop. A sensor
    ' thread that an earlier test's simulator took down mid-reading (its link gone) is started afresh, as at
    ' power-up.
    Friend Shared Sub OnHome(ByVal steps As Action(Of frmMeasurementDisplay))
        Dim forms = Global.ADP400.My.MyProject.Forms
        Dim failed As Exception = Nothing
        If polsensor.pol.trdPolarimeter IsNot Nothing AndAlso Not polsensor.pol.trdPolarimeter.IsAlive Then
            polsensor.pol.trdPolarimeter = Nothing
            polsensor.pol.status = classPol.statuses.notready
        End If
        forms.frmMeasurementDisplay = Nothing
        Dim home As frmMeasurementDisplay = forms.frmMeasurementDisplay
        init7segbitmaps()
        AddHandler home.Shown, Sub()
                                   Try
                                       steps(home)
                                   Catch ex As Exception
                                       failed = ex
                                   End Try
                                   home.formLeaving()
                                   WaitFor(Function() polsensor.pol.status = classPol.statuses.paused, 5)
                                   home.Close()
                               End Sub
        home.ShowDialog()
        forms.frmMeasurementDisplay = Nothing
        If failed IsNot Nothing Then Throw failed
    End Sub

    ' Lets the screens run until done holds, for at most seconds.
    Friend Shared Function WaitFor(ByVal done As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do Until done() OrElse waited.Elapsed.TotalSeconds > seconds
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return done()
    End Function

    ' A wrong PIN is refused with a message and logged; the operator's PIN logs the operator in.
    <Fact>
    Public Sub WrongPinIsRefusedAndTheRightOneLogsIn()
        Dim messages As New List(Of String)
        Dim driver As Timer = CalibrationTests.Drive(messages, "PasswordEntry:999D", "Msgpopup:D", "PasswordEntry:123D")
        Assert.False(users.login("Log in", Color.Blue))
        Assert.Equal(0, users.loggedin)
        Assert.True(users.login("Log in", Color.Blue))
        driver.Stop()
        Assert.Equal(operatorindex, users.loggedin)
        Assert.StartsWith("Login failed.", Assert.Single(messages))
        Assert.True(syslog.load(syslog.count("") - 1))
        Assert.Equal("User '' failed to login.", syslog.text)
    End Sub

    ' Setup → Users → a user → Advanced → RFID tag: the tag presented is paired with the user, also on a
    ' second pairing in the same run.
    <Fact>
    Public Sub TagPresentedOnThePairingScreenIsPaired()
        Dim messages As New List(Of String)
        Dim driver As Timer = CalibrationTests.Drive(messages, "Msgpopup:A", "Msgpopup:A")
        For Each presented As String In {Tag, "0123456780"}
            Dim presenter As New Timer With {.Interval = 200}
            AddHandler presenter.Tick, Sub()
                                           If Application.OpenForms.OfType(Of MenuSetupUsersUserPairRFID).Any() Then
                                               presenter.Stop()
                                               sim.Send("tag " & presented)
                                           End If
                                       End Sub
            presenter.Start()
            Dim screen As New MenuSetupUsersUserAdvanced With {.userindex = operatorindex}
            AddHandler screen.Shown, Sub()
                                         menus.curpos = 2
                                         menus.action = classmenu.menuaction.selected
                                         screen.menuactions()
                                         menus.action = classmenu.menuaction.quit   'left with A, which stops its idle-exit timer
                                         screen.menuactions()
                                     End Sub
            screen.ShowDialog()
            Assert.Equal(presented, users.member(operatorindex).tagid)
        Next
        driver.Stop()
        Assert.Equal({"The RFID tag has been paired.", "The RFID tag has been paired."}, messages)
    End Sub

    ' On home a user's tag logs that user in and, presented again, out; an idle user is logged out after
    ' the keep-logged-in time.
    <Fact>
    Public Sub TagOnHomeTogglesTheLoginAndIdleLogsOut()
        users.member(operatorindex).tagid = Tag
        OnHome(Sub(home)
                   sim.Send("tag " & Tag)
                   Assert.True(WaitFor(Function() users.loggedin = operatorindex, 5))
                   sim.Send("tag " & Tag)
                   Assert.True(WaitFor(Function() users.loggedin = 0, 5))
                   users.keeploggedin = 1
                   users.loginuser(operatorindex)
                   Assert.True(WaitFor(Function() users.loggedin = 0, 5))
               End Sub)
    End Sub

    ' Setup → Users → a locked-out user: the administrator's reset is kept when the users are loaded again.
    <Fact>
    Public Sub LockoutResetIsKeptAfterReload()
        users.userlockout = 3
        users.member(operatorindex).failedlogin = 15
        users.member(operatorindex).save()
        Dim messages As New List(Of String)
        Dim driver As Timer = CalibrationTests.Drive(messages, "Msgpopup:C")
        Using screen As New MenuSetupUsersUser With {.userindex = operatorindex}
            AddHandler screen.Shown, Sub()
                                         menus.action = classmenu.menuaction.quit
                                         screen.menuactions()
                                     End Sub
            screen.ShowDialog()
        End Using
        driver.Stop()
        Assert.Single(messages)
        users.loadfromdatabase()
        Assert.Equal(0, CInt(users.member(operatorindex).failedlogin))
    End Sub

    ' Network sign-in: the log-in's test of the auth server ends once the server answers OK.
    <Fact>
    Public Sub AuthServerAnsweringOkEndsTheConnectionTest()
        ' A stand-in auth server on the port the program uses: it takes the handshake and answers OK.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 23)
        server.Start()
        Task.Run(Sub()
                     Using client As Net.Sockets.TcpClient = server.AcceptTcpClient()
                         Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                         stream.ReadByte()
                         Dim reply() As Byte = Text.Encoding.ASCII.GetBytes(New modEncryptTripleDES.classSimple3Des("secret").EncryptData("OK"))
                         stream.Write(reply, 0, reply.Length)
                     End Using
                 End Sub)
        users.netauthserverip = Net.IPAddress.Loopback
        users.netauthsharedpass = "secret"
        Try
            Dim test As Task = Task.Run(Sub()
                                            userauthenticator.testconnection()
                                            userauthenticator.waittotestconnection()
                                        End Sub)
            Dim ended As Boolean = test.Wait(15000)
            Dim status As classUserAuthenticator.enumuserauthprogress = userauthenticator.status
            If Not ended Then userauthenticator.status = classUserAuthenticator.enumuserauthprogress.stopped   'lets the wait end
            Assert.True(ended, "waittotestconnection did not return within 15 s; status " & status.ToString)
            Assert.Equal(classUserAuthenticator.enumuserauthprogress.connected, status)
        Finally
            server.Stop()
        End Try
    End Sub

End Class
