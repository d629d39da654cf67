' Service calibration: the factory span entered on the Factory Span screen (Service Menu → Calibrate) is sent
' to the sensor and stored with the instrument's calibration.

Public Class ServiceCalibrationTests

    <Fact>
    Public Sub FactorySpanEnteredIsSentToTheSensorAndStored()
        Dim readback As Double
        HomeTests.OnHome(Sub(home, sim)
                             home.formLeaving()   'as the Main Menu key does
                             ' The service screen is opened only once the sensor reports paused
                             ' after the home screen is left.
                             HomeTests.WaitFor(Function() polsensor.pol.status = polsensor.classPol.statuses.paused)
                             Dim screen = HomeTests.Screens.MenuServiceCalibrationFactoryspan
                             Dim entry = HomeTests.Screens.frmOBDAREX_NumericalEntry
                             ' Both handlers are registered before ShowDialog, which blocks. The
                             ' entry handler is registered inside the screen's handler, so it
                             ' answers the number entry shown after 2 and F1 are pressed, with F4
                             ' accepting 1.0012.
                             HomeTests.WhenShown(screen, Sub()
                                                             HomeTests.WhenShown(entry, Sub()
                                                                                            entry.txtValue.Text = "1.0012"
                                                                                            HomeTests.Press(entry, Keys.F4)
                                                                                        End Sub)
                                                             HomeTests.Type(screen, "2")
                                                             HomeTests.Press(screen, Keys.F1)
                                                         End Sub)
                             screen.ShowDialog()
                             ' getinfo reads the sensor again, so spanfc is what the sensor now
                             ' holds.
                             polsensor.pol.getinfo()
                             readback = polsensor.pol.spanfc
                         End Sub)
        Assert.Equal(1.0012, readback, 6)
        ' Zeroing the constant first shows that load takes the value from the stored calibration.
        optics.calib.factory.spanconst = 0
        optics.calib.load()
        Assert.Equal(1.0012, optics.calib.factory.spanconst, 6)
    End Sub

End Class
