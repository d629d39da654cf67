''' <summary>
''' Checks power-up in two ways. The first runs the whole start through HomeTests.OnHome, after
''' which the language, model, methods and users must be loaded and the home screen must show a live
''' reading. The second calls frmPowerUpLoading's setupregistry alone, after the FTP server's
''' UseAuthentication value has been removed. That test keeps the USB DefaultClientDriver value
''' first and, whatever the outcome, writes UseAuthentication back as DWord 1, restores that driver
''' value and reloads the configuration.
''' </summary>
Public Class StartUpTests
    ' The instrument's start: power-up steps load every store, then the home screen opens with a live reading.
    <Fact> Public Sub PowerUpLoadsTheDatabasesAndTheHomeScreenOpens()
        Dim active As Boolean = False
        ' The flags are read inside the callback, while the home screen is still open.
        HomeTests.OnHome(Sub(home, sim) active = globals.measurementdisplayactive And polsensor.pol.updated)
        Assert.True(active)
        Assert.Equal("ENGLISH", globals.lang.loaded.ToUpper())
        Assert.False(String.IsNullOrEmpty(globals.instrument.model))
        Assert.True(globals.methods.items.Count >= 2)
        Assert.True(globals.users.member.Count >= 2)
    End Sub

    ' Power-up's registry set-up with an FTP server value missing writes the value instead of stopping.
    <Fact> Public Sub PowerUpWritesAMissingFtpServerValue()
        LayDatabases()
        config.loadfromdatabase()
        users.loadfromdatabase()
        Dim usb As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Drivers\USB\FunctionDrivers")
        Dim driver As Object = usb.GetValue("DefaultClientDriver")
        usb.Close()
        Using ftpd As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)
            ftpd.DeleteValue("UseAuthentication")
        End Using
        Try
            Using powerup As New frmPowerUpLoading
                powerup.timerSpinner.Enabled = False
                UsbDataTests.Run(powerup, "setupregistry")
            End Using
            Using ftpd As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD")
                Assert.Equal(1, ftpd.GetValue("UseAuthentication"))
            End Using
        Finally
            Using ftpd As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)
                ftpd.SetValue("UseAuthentication", 1, Microsoft.Win32.RegistryValueKind.DWord)
            End Using
            usb = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Drivers\USB\FunctionDrivers")
            ' driver is Nothing when the value was absent before, so the value is deleted rather
            ' than written back.
            If driver Is Nothing Then usb.DeleteValue("DefaultClientDriver", False) Else usb.SetValue("DefaultClientDriver", driver)
            usb.Close()
            config.loadfromdatabase()
        End Try
    End Sub
End Class
