'========================================================================
'Start of the program: the instrument's power-up order
'========================================================================
Module StartUp
    Sub Main()
        Declare_RFM340_DLL.Initialise()      'works out the board type before any other call
        Declare_RFM340_DLL.Hardware_Open()   'must be called once before using other functions
        polsensor.AssignComPort()            'frmPowerUpLoading opens the sensor port
        frmPowerUpLoading.ShowDialog()       'loads config (and its language), instrument, calibration, methods, users
        instrument.softwareinfo.CollectData() 'software version codes (Help -> Information, reports)
        tec.teccontrol.pause = True          'the TEC thread, polling COM1 since power-up, leaves it to the start
        Threading.Thread.Sleep(1000)         'once the exchange of its current tick is done
        tec.startstoppeltier()               'temperature control as the stored mode says
        tec.teccontrol.pause = False
        globals.init7segbitmaps()
        frmSplashScreen.ShowDialog()         'sensor on and validated
        frmMeasurementDisplay.ShowDialog()   'home screen until switched off (hold A, confirm)
        Declare_RFM340_DLL.Hardware_Close()
    End Sub
End Module
