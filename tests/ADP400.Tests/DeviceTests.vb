' Tests of the instrument's serial links (sensor, Peltier controller, RFID reader) and of the
' native stand-ins, through the program's own code against DeviceSim.

Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' The simulator behind the three serial links; the calibration test replaces it partway
    ''' through to stand for a restart of the instrument.
    ''' </summary>
    Private sim As DeviceSim

    Public Sub New()
        ' Sets the working directory to the program folder, so that relative paths in the
        ' program's code resolve the way they do when the program runs.
        Environment.CurrentDirectory = AppFolder
        ' Deletes any state file an earlier test's simulator left behind, so that state does not
        ' carry over into the simulator created on the next line.
        IO.File.Delete(IO.Path.Combine(AppFolder, "devicesim.state"))
        sim = New DeviceSim()
    End Sub

    ''' <summary>
    ''' Closes each of the three ports that exists and is open, then disposes the simulator. It is
    ''' used at the end of each test and, on its own, in the middle of the calibration test.
    ''' </summary>
    Private Sub StopSim()
        For Each port As IO.Ports.SerialPort In {ComPol, ComPortTEC, ComRFID}
            If port IsNot Nothing AndAlso port.IsOpen Then port.Close()
        Next
        sim.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopSim()
    End Sub

    Private Sub SensorOn()
        ' The sensor's port must be assigned before it can be opened.
        AssignComPort()
        ComPol.Open()
        Assert.True(switchpolon())
    End Sub

    <Fact>
    Public Sub SensorReadingFollowsTheSampleRotation()
        SensorOn()
        sim.Send("rotation 12.5")
        Assert.True(pol.collect())
        Assert.Equal(12.5, pol.phaseavg, 3)
        Assert.True(pol.polbuf > 0)
    End Sub

    <Fact>
    Public Sub LowLevelZeroZeroesTheSensorOutput()
        SensorOn()
        sim.Send("rotation 5")
        pol.collect()
        Assert.True(pol.lowlevelzero())
        pol.collect()
        Assert.Equal(0.0, pol.phaseavg, 3)
        sim.Send("rotation 7.25")
        pol.collect()
        ' The zero was taken at 5, so a rotation of 7.25 should read 7.25 − 5 = 2.25.
        Assert.Equal(2.25, pol.phaseavg, 3)
    End Sub

    <Fact>
    Public Sub NewSampleRestartsTheStabilityTimer()
        SensorOn()
        pol.collect()
        pol.collect()
        ' Waits long enough that the timer is past 600 ms before the rotation changes, so a reset
        ' shows up as a reading below 600.
        Threading.Thread.Sleep(600)
        Assert.True(pol.timerBufferCleared.ElapsedMilliseconds >= 600)
        sim.Send("rotation 30")
        pol.collect()
        Assert.True(pol.timerBufferCleared.ElapsedMilliseconds < 600)
    End Sub

    <Fact>
    Public Sub CalibrationSentToTheSensorIsReadBackAfterARestart()
        SensorOn()
        instrument.serialno = "PA24680"
        optics.calib.current.spanconst = 0.9987
        optics.calib.factory.spanconst = 1.0012
        optics.calib.current.vledsp = 2.375
        optics.calib.factory.vledsp = 2.5
        optics.calib.wavconst = 0.0125
        sendpolcalib()
        StopSim()
        ' A new simulator is created without deleting the state file, so the calibration can only
        ' come back from what the earlier simulator kept.
        sim = New DeviceSim()
        ' StopSim closed ComPol, so it is reopened here; the port assigned earlier is kept, and
        ' AssignComPort is not called again.
        ComPol.Open()
        pol.getinfo()
        Assert.Equal("PA24680", pol.serial)
        Assert.Equal(0.9987, pol.spancu, 6)
        Assert.Equal(1.0012, pol.spanfc, 6)
        Assert.Equal(2.375, pol.vledsp, 5)
        Assert.Equal(0.0125, pol.wavconst, 5)
    End Sub

    <Fact>
    Public Sub PresentedTagIsReadOnce()
        RFID_Com_Setup()
        sim.Send("tag 0123456789")
        Dim waited As Stopwatch = Stopwatch.StartNew()
        ' Polls every 50 ms, for at most 3 s, until the reader reports data.
        Do Until RFID_Com_Status() <> 0 OrElse waited.ElapsedMilliseconds > 3000
            Threading.Thread.Sleep(50)
        Loop
        ' The array has 11 bytes (indices 0 to 10). The tag's ten characters are read from index 1
        ' onward, and a second read returning 0 shows that the tag is delivered only once.
        Dim data(10) As Byte
        Assert.Equal(1, RFID_Com_Read(11, data))
        Assert.Equal("0123456789", Text.Encoding.ASCII.GetString(data, 1, 10))
        Assert.Equal(0, RFID_Com_Read(11, data))
    End Sub

    <Fact>
    Public Sub UsbPrinterTextLandsInThePrinterFile()
        Dim printout As String = Environment.GetEnvironmentVariable("ADP400_PRINTER")
        IO.File.Delete(printout)
        ' Visual Basic strings have no escapes, so the four characters \r\n reach the program as
        ' written; the assertion expects them to be printed as CR LF and the degree sign as an
        ' apostrophe.
        Assert.True(sendstringtoprinter("Temp 20.0°C\r\n", 2))
        Assert.Equal("Temp 20.0'C" & vbCrLf, IO.File.ReadAllText(printout))
    End Sub

    <Fact>
    Public Sub UsbStickFolderIsFound()
        IO.Directory.CreateDirectory("/USBDisk1")
        Try
            Assert.Equal(1, colourandconnect.usbdisk.noofusbdisks())
            Dim name As String = ""
            Assert.True(colourandconnect.usbdisk.singleusbdiskname(name))
            Assert.Equal("/USBDisk1", name)
        Finally
            IO.Directory.Delete("/USBDisk1")
        End Try
    End Sub

End Class
