Public Class StartUpTests
    ' The instrument's start: power-up steps load every store, then the home screen opens with a live reading.
    <Fact> Public Sub PowerUpLoadsTheDatabasesAndTheHomeScreenOpens()
        TestEnv.LayDatabases()
        Using sim As New DeviceSim()
            Dim forms = Global.ADP400.My.MyProject.Forms
            Declare_RFM340_DLL.Initialise()
            Declare_RFM340_DLL.Hardware_Open()
            polsensor.AssignComPort()
            Assert.Equal(DialogResult.OK, forms.frmPowerUpLoading.ShowDialog())
            Assert.Equal("ENGLISH", globals.lang.loaded.ToUpper())
            Assert.False(String.IsNullOrEmpty(globals.instrument.model))
            Assert.True(globals.methods.items.Count >= 2)
            Assert.True(globals.users.member.Count >= 2)
            globals.init7segbitmaps()

            Dim home = forms.frmMeasurementDisplay
            Dim active As Boolean = False
            AddHandler home.Shown, Sub()
                                       active = globals.measurementdisplayactive And polsensor.pol.updated
                                       home.formLeaving()
                                       home.Close()
                                   End Sub
            home.ShowDialog()
            Assert.True(active)
        End Using
    End Sub
End Class
