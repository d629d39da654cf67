' Shows a splash screen with a header and a model-specific image while the sensor is started, and
' runs the rest of startup from a one-shot timer tick. Load prepares the layout, status text and
' header bitmap and starts the timer, and Paint draws the splash art. The tick powers the sensor
' and retries until it returns readings, logs the result, and either pushes calibration to the
' sensor or compares it through checkpolinfo. It then handles the startup lock, network time sync
' and setup wizard, and sets DialogResult to OK, which closes the modal form. checkpolinfo turns
' calibration mismatches into a bit mask and offers to import the sensor's values or push the
' instrument's own.
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing

Public Class frmSplashScreen

    ''' <summary>
    ''' Drawn into once in Load by drawHeader and then shown in picboxHeaderInfo; it is 480 pixels
    ''' wide and headerheight tall.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Private Sub frmSplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Cursor.Hide()

        BackColor = backgroundcolour

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        globalheadercolour = COLOUR_HEADER_SUCCESS
        labTitle.Text = lang.names(120)

        ' An empty configured greeting falls back to the language dialog string 208.
        If config.service.startupgreeting = "" Then
            labStatus.Text = lang.dialogs(208)
        Else
            labStatus.Text = config.service.startupgreeting
        End If

        labTitle.Font = stdfont
        labStatus.Font = stdfontbold

        ' The tick fires only after Load returns and the message loop runs, so the splash can
        ' paint before the blocking startup work in the tick begins.
        TimerOneTimeOnly.Enabled = True

        ' Resets the shared header drawing state before drawHeader renders the title into
        ' headerbitmap.
        headerinfographic.Clear(Color.Black)
        headerinfowidth = 0
        drawHeader(headerbitmap, labTitle.Text, True, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub frmSplashScreen_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    
        ' Turns the power LED on and applies the configured backlight on every paint.
        Declare_RFM340_DLL.Power_LED(1)
        Declare_RFM340_DLL.BackLight(config.disp.backlight)
        e.Graphics.Clear(Color.Black)
        ' Fills the band between header and footer, inset 4 pixels at top and bottom: it starts at
        ' headerheight + 4 and is the screen height minus footer, header and 8 pixels tall.
        e.Graphics.FillRectangle(stdinvbrush, 0, headerheight + 4, 480, screenheight - footerheight - headerheight - 8)
    
        Dim bmtodraw As Bitmap
    
        If instrument.isADP Then
            bmtodraw = My.Resources.bmSplashADP
        Else
            bmtodraw = My.Resources.bmSplashADS
        End If
    
        Dim attr As New Imaging.ImageAttributes
        ' Uses the image's top-left pixel as both ends of the colour key, so that exact colour is
        ' drawn transparent.
        attr.SetColorKey(bmtodraw.GetPixel(0, 0), bmtodraw.GetPixel(0, 0))
        Dim destrect As New Rectangle(13, 79, bmtodraw.Width, bmtodraw.Height)
        Dim smallerfont As Font = New Font("Arial", 47, FontStyle.Bold)
        ' On the tx53 module the first font is disposed and replaced by a ClearType font of the
        ' same face, size and weight.
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then smallerfont.Dispose() : smallerfont = CreateFont("Arial", 47, Microsoft.WindowsCE.Forms.LogFontWeight.Bold, _
                                                                   Microsoft.WindowsCE.Forms.LogFontQuality.ClearType, False)
        e.Graphics.DrawImage(bmtodraw, destrect, 0, 0, bmtodraw.Width, bmtodraw.Height, GraphicsUnit.Pixel, attr)
        ' Draws the model name from its fourth character on, so "ADP430" shows "430".
        e.Graphics.DrawString(instrument.model.Substring(3), smallerfont, stdbrushblack, 186.0F, 91.0F)
        smallerfont.Dispose()
        attr.Dispose()
        bmtodraw.Dispose()

    End Sub

    Private Sub TimerOneTimeOnly_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerOneTimeOnly.Tick

        ' Disabled first so the startup sequence runs only once.
        TimerOneTimeOnly.Enabled = False

        switchpolon()

        Thread.Sleep(2000)
        pol.collect()

        Dim poll_logmessage As String = "Instrument switched ON."

        Dim collectcount As New Integer
        collectcount = 0

        'changed to udpate so screen doesn't appear hung

        With pol
            ' All readings zero with the buffer blocked counts as no data, and each pass
            ' power-cycles the sensor (off 1 s, on 2 s) and collects again, counting retries in
            ' collectcount.
            Do While _
                    (.phaseavg = 0 And _
                    .phase = 0 And _
                    .phasefreq = 0 And _
                    .level = 0 And _
                    .cvled = 0 And _
                    .polbufstatus = polsensor.classPol.polbufstatuses.blocked And _
                    .leveldb = 0 And _
                    .absod = 0 And _
                    .odz = 0 And _
                    .od = 0 And _
                    .motorfluc = 0 And _
                    .motorv = 0)

                labStatus.Text = "Initialising sensor..."


                labStatus.Refresh()
                switchpoloff()
                DozeMS(1000)
                labStatus.Text = "Starting up sensor..."
                labStatus.Refresh()
                switchpolon()
                DozeMS(2000)
                labStatus.Text = "Validating sensor..."
                labStatus.Refresh()
                .collect()
                collectcount = collectcount + 1
            Loop
        End With

        ' With two retries the log reads "Instrument switched ON. (2)"; with none the count is
        ' left off.
        If collectcount > 0 Then poll_logmessage = poll_logmessage & " (" & collectcount.ToString & ")"
        syslog.add(classsyslog.types.info, poll_logmessage)

        ' A pending default request pushes calibration to the sensor and clears the flag;
        ' otherwise the sensor info is read and compared.
        If pol.defaultrequested Then
            sendpolcalib()
            pol.defaultrequested = False
        Else
            pol.getinfo()
            checkpolinfo()
        End If
        
        If config.service.startuplock Then
            frmUnlockScreen.ShowDialog()
        End If


        ' Time sync runs only when a time server is configured.
        If Not config.datetime.timeserver = "" Then

            labStatus.Text = lang.dialogs(624)
            labStatus.Refresh()
            With config.datetime
                .syncroniseclocktonetwork(classconfig.classdatetime.enumsyncclockmode.sync_auto, Nothing)
            End With

        End If

        If config.service.setupwizard Then
            globalheadercolour = COLOUR_HEADER_DANGER
            executeSetupWizard()
            ' Clearing and saving the flag keeps the wizard from running on the next start.
            config.service.setupwizard = 0
            config.service.save()
            'now set dates if 1/1/1900 as no backup has been taken
            If config.maint.backuplast = New DateTime(1900, 1, 1) Then
                ' A backup date of 1 January 1900 is treated as never set, so it becomes now and
                ' the next scheduled backup is recalculated from the reminder.
                config.maint.backuplast = Now
                config.maint.save()
                config.calc_filterreminder(config.maint.backupreminder, config.maint.backuplast, config.maint.backupscheduled)
            End If

            If config.savedresultsopts.lastexported <= New DateTime(1900, 1, 1) Then
                config.savedresultsopts.lastexported = Now
                config.savedresultsopts.lastscheduled = Now
                config.savedresultsopts.save()
            End If

            If config.syslogopts.lastexported <= New DateTime(1900, 1, 1) Then
                config.syslogopts.lastexported = Now
                config.syslogopts.lastscheduled = Now
                config.syslogopts.save()
            End If
        End If

        ' Setting DialogResult closes the modal splash and hands control back to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub picboxHeaderInfo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxHeaderInfo.Paint

    End Sub

    Private Sub checkpolinfo()

        ' Bit mask: 1 serial, 2 current span, 4 factory span, 8 current LED setpoint, 16 factory
        ' LED setpoint, 32 wavelength constant; if only the wavelength constant differs by more
        ' than 0.00001 the code is 32.
        Dim errorcode As Integer = 0

        ' Characters 2 to 6 of both serials are compared, and only when each is at least 7
        ' characters long.
        If pol.serial.Length >= 7 And instrument.serialno.Length >= 7 Then
            If Not pol.serial.Substring(2, 5) = instrument.serialno.Substring(2, 5) Then errorcode = 1
        End If

        If Math.Abs(pol.spancu - calib.current.spanconst) > 0.00001 Then errorcode = errorcode Or 2
        If Math.Abs(pol.spanfc - calib.factory.spanconst) > 0.00001 Then errorcode = errorcode Or 4
        If Math.Abs(pol.vledsp - calib.current.vledsp) > 0.00001 Then errorcode = errorcode Or 8
        If Math.Abs(pol.vledspfc - calib.factory.vledsp) > 0.00001 Then errorcode = errorcode Or 16
        If Math.Abs(pol.wavconst - calib.wavconst) > 0.00001 Then errorcode = errorcode Or 32

        If Not errorcode = 0 Then
            ' keeploggedin is zeroed for the dialogs and restored at the end of this block.
            Dim tempkeep As Integer = users.keeploggedin
            users.keeploggedin = 0
            ' A result of 4 imports from the sensor; any other result pushes the instrument's
            ' calibration to the sensor instead.
            If msgpopup.showdialog(lang.dialogs(9), _
                               "New 61-A36 detected, import calibration from 61-A36?", _
                               lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 3) = 4 Then

                'changed / added here to prompt as to which model this is, ADP/ADS diff spanabsod

                If instrument.serialno = "PA00000" Then

                    ' Reached only when the instrument serial is PA00000; the current model is
                    ' preselected if it is in this list, otherwise the first entry.
                    Dim models() As String = {"ADP430", "ADP450", "ADS435", "ADS455", "ADS438", "ADS458"}
                    Dim selectedmodel As Integer = 0

                    For n As Integer = 0 To models.Count - 1
                        If instrument.model = models(n) Then selectedmodel = n
                    Next

                    Dim pressedyes As Boolean = False
                    Dim msgpressed As Byte = Nothing

                    ' Repeats the list until the model is confirmed with 4, or until the list is
                    ' quit or the confirm returns 1, which also counts as quitting.
                    Do

                        pressedyes = False

                        alist.autolistfromarray(selectedmodel, "Set Instrument Model...", models)

                        If alist.action = classalist.actionresult.selected Then

                            msgpressed = msgpopup.showdialog(lang.dialogs(9), _
                            "Confirm that this instrument is a " & models(selectedmodel) & ".", _
                            lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 7)

                            Select Case msgpressed
                                Case 4
                                    pressedyes = True
                                Case 1
                                    alist.action = classalist.actionresult.quit
                            End Select

                        End If

                    Loop Until pressedyes Or alist.action = classalist.actionresult.quit

                    ' Only a confirmed selection saves the model, recalculates the resolution and
                    ' peltier settings and stores the sensor's probe constant as scale factor 0.
                    If alist.action = classalist.actionresult.selected Then

                        instrument.model = models(selectedmodel)

                        instrument.setupmaxresol()
                        instrument.setupusepeltier()

                        instrument.save()

                        instrument.softwareinfo.CollectData()

                        Dim _probeconstANDamp As Integer = polgetprobeconst()
                        tempconsts.scalefactor(0) = _probeconstANDamp
                        tempconsts.save()

                    End If

                End If

                ' The serial is rebuilt as "PA" plus sensor characters 2 to 6, so "XX12345" gives
                ' "PA12345".
                If pol.serial.Length >= 7 Then instrument.serialno = "PA" & pol.serial.Substring(2, 5)

                ' Copies all five calibration values from the sensor before saving both
                ' calibration and instrument.
                calib.current.spanconst = pol.spancu
                calib.current.vledsp = pol.vledsp
                calib.factory.spanconst = pol.spanfc
                calib.factory.vledsp = pol.vledspfc
                calib.wavconst = pol.wavconst

                calib.save()
                instrument.save()

            Else

                ' Pushes the instrument's calibration to the sensor, runs the automatic LED setup
                ' aiming for an absorbance of 0.5, then saves to the sensor's non-volatile store.
                sendpolcalib()
                MenuServiceSettingsLEDAuto.aimabsod = 0.5
                MenuServiceSettingsLEDAuto.ShowDialog()
                savepolnv()

            End If
            users.keeploggedin = tempkeep
        End If
    End Sub
End Class
