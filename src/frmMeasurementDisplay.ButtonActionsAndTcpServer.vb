Imports System.Data
Imports System.Drawing
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics.Resources
Imports System.Threading

Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form

#Region "Methods"

#Region "Private"

#End Region

#Region "Public"

    Public Function specificrotationdata() As Boolean

        ' The first value must lie between 0.0001 and 500. The second is asked only when the
        ' method's scale equation is 107 and must lie between 0 and 99.9999.
        numin.showdialoglimitedrange(lang.names(190), lang.names(191), result.eqconsts(3), 74, "", classnumin.states.dp, classnumin.states.number, 0.0001, 500, False)
        If numin.action = classnumin.actionresults.entered Then
            If methods.items(methods.selected).scaleequation = 107 Then
                numin.showdialoglimitedrange(lang.names(190), lang.names(309), result.eqconsts(4), 128, "", classnumin.states.dp, classnumin.states.positivenumber, 0, 99.9999, False)
                If numin.action = classnumin.actionresults.entered Then
                    specificrotationdata = True
                Else
                    specificrotationdata = False
                End If
            Else
                specificrotationdata = True
            End If

            If specificrotationdata Then
                ' Results are recalculated only when every required value was entered. A cancel
                ' returns False and leaves them as they were.
                calcpol(True, True, optics.resultreadtypes.measurement)
            End If
        Else
            specificrotationdata = False
        End If
    End Function

    Public Function perinvsucrosedata() As Boolean

        ' Accepts 0.0001 to 1500. percentchangedata uses the same range with its own title.
        numin.showdialoglimitedrange(lang.names(185), lang.names(184) & ":", result.eqconsts(3), 128, "", classnumin.states.dp, classnumin.states.number, 0.0001, 1500, False)

        If numin.action = classnumin.actionresults.entered Then
            'Run CalcPol routine without updating store
            calcpol(True, True, optics.resultreadtypes.measurement)
            'data entered into box
            perinvsucrosedata = True
        Else
            'data not entered into box
            perinvsucrosedata = False
        End If

    End Function

    Public Function percentchangedata() As Boolean

        numin.showdialoglimitedrange(lang.names(186), lang.names(184) & ":", result.eqconsts(3), 128, "", classnumin.states.dp, classnumin.states.number, 0.0001, 1500, False)

        If numin.action = classnumin.actionresults.entered Then
            'Run CalcPol routine without updating store
            calcpol(True, True, optics.resultreadtypes.measurement)
            'data entered into box
            percentchangedata = True
        Else
            'data not entered into box
            percentchangedata = False
        End If

    End Function

    Public Function concdata() As Boolean

        ' Accepts -36000 to 36000. The last argument differs from the other entry dialogs.
        numin.showdialoglimitedrange(lang.names(192), lang.names(193), result.eqconsts(2), 35, "", classnumin.states.dp, classnumin.states.number, -36000, 36000, True)
        If numin.action = classnumin.actionresults.entered Then
            calcpol(True, True, optics.resultreadtypes.measurement)
            concdata = True
        Else
            concdata = False
        End If

    End Function

    Public Function puritydata() As Boolean

        ' Purity is limited to 0.01 to 100.
        numin.showdialoglimitedrange(lang.names(194), lang.names(188), result.eqconsts(3), 35, "", classnumin.states.dp, classnumin.states.number, 0.01, 100, False)
        If numin.action = classnumin.actionresults.entered Then
            calcpol(True, True, optics.resultreadtypes.measurement)
            puritydata = True
        Else
            puritydata = False
        End If

    End Function

    Private Sub autodeselectspanmethod()

        'See if current method is the span AND it is hidden from the method selection menu
        If methods.selected = 1 And methods.hidenom <> 0 Then
            'The current span method is still hidden, so assume the user cannot still see the span method,
            'and deselect it and use the method stored before the span method was selected.
            methods.selected = calib.methodselectedbeforespan
            ' If the method stored before span is no longer valid, the default selection is used.
            ' Either way, the reading on screen is discarded.
            If Not validateselectedmethod() Then
                methods.initselectedmethod()
            End If
            result.saved = optics.enumsaved.noreading
        End If

    End Sub

    Public Sub setsoftkeybackcolour()
        ' The first two key colours swap with protection level, in step with the zero key moving
        ' between A and B.
        If users.protectionlevel < classusers.protectionlevels.operator_ Then
            softKeyColours(0) = COLOUR_BUTTON_PURPLE
            softKeyColours(1) = COLOUR_BUTTON_BLUE
        Else
            softKeyColours(0) = COLOUR_BUTTON_GREEN
            softKeyColours(1) = COLOUR_BUTTON_PURPLE
        End If
        softKeyColours(2) = COLOUR_BUTTON_ORANGE
        softKeyColours(3) = COLOUR_BUTTON_RED

        ' When disp.reading is not 1, all four keys are grey whatever the level.
        If config.disp.reading = 1 Then
            picboxSoftA.BackColor = (softKeyColours(0))
            picboxSoftB.BackColor = (softKeyColours(1))
            picboxSoftC.BackColor = (softKeyColours(2))
            picboxSoftD.BackColor = (softKeyColours(3))
        Else
            picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
        End If
    End Sub

    Private Sub logininsuffientrights(ByVal area As String)

        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False, False, False)
        ' The area text goes into the system log as passed. Callers pass either a localised name
        ' or a fixed English word.
        syslog.add(classsyslog.types.user, "User attempted to log into " & area & " with insufficient rights.")

    End Sub

    Public Function TCPServerStart() As Boolean
        ' The listener binds only to the address from GetIPv4Address. Any failure, including an
        ' unparsable address or a port already in use, returns False.
        Dim PortNumber As Integer = 23
        Try
            Dim localaddr As IPAddress = IPAddress.Parse(GetIPv4Address())
            tcpserver = New System.Net.Sockets.TcpListener(localaddr, PortNumber)
            tcpserver.Start()
            ' The connection check polls every 500 ms as soon as the server starts.
            tcpservertimercheckconnection.Interval = 500
            tcpservertimercheckconnection.Enabled = True
            tcpservertimertimeout.Interval = 10000 ' TimeOut after 10 seconds
            tcpservertimertimeout.Enabled = False ' Disable until first connect
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function TCPServerStop() As Boolean
        If tcpserver IsNot Nothing Then
            tcpserver.Stop()
            tcpserver = Nothing
            tcpservertimercheckconnection.Enabled = False
        End If
    End Function

    Public Function TCPDataAvailable() As Boolean
        If mytcpstream Is Nothing Then
            Return False
        Else
            Try
                Return mytcpstream.DataAvailable()
            Catch ex As NullReferenceException
                Return False
            End Try
        End If
    End Function

    Public Function TCPReadData() As String
        ' An upper bound of 2048 gives a 2049-byte buffer. At most that many bytes are taken per
        ' call.
        Dim incomingBuffer() As Byte = New [Byte](2048) {}
        Dim Data As String = ""
        Dim bytesread As Integer
        If TCPDataAvailable() Then
            bytesread = mytcpstream.Read(incomingBuffer, 0, incomingBuffer.Length)
            ' A zero byte count, as returned when the peer has closed the stream, leaves Data
            ' empty and sends nothing back.
            If bytesread Then
                Data = Encoding.ASCII.GetString(incomingBuffer, 0, bytesread)
                ' The bytes received are written straight back to the client, giving an echo.
                mytcpstream.Write(incomingBuffer, 0, bytesread)
            End If
        End If
        'Reset timeout
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return Data
    End Function

    Public Function TCPReadByte() As Byte
        ' Upper bound 1 gives two bytes. Only the first is filled and returned.
        Dim incomingBuffer() As Byte = New [Byte](1) {}
        Dim Data As String = ""
        Dim bytesread As Integer
        'Wait for data
        While Not mytcpstream.DataAvailable()
        End While
        bytesread = mytcpstream.Read(incomingBuffer, 0, 1)
        'Reset timeout
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return incomingBuffer(0)
    End Function

    Public Function TCPWrite(ByVal outstring As String) As Boolean
        Dim OutBuffer() As Byte = Encoding.ASCII.GetBytes(outstring)
        Dim b As Boolean = True
        Try
            mytcpstream.Write(OutBuffer, 0, OutBuffer.Length)
        Catch ex As Exception
            b = False
        End Try
        'Reset timeout
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return b
    End Function

    Public Function TCPWriteLine(ByVal outstring As String) As Boolean
        Dim b As Boolean = True
        Try
            ' TCPWrite catches its own errors and reports them through its result.
            b = TCPWrite(outstring & vbCrLf)
        Catch ex As Exception
            b = False
        End Try
        Return (b)
    End Function

    ''' <summary>
    ''' This routine checks to see if a backup reminder needs to be displayed, and if so it displays it
    ''' </summary>
    ''' <returns>A boolean to say if user wishes to cancel action calling this sub.</returns>
    Public Function backupreminder() As Boolean

        Dim relogin As Boolean = False
        Dim cancel As Boolean = False
        Dim timerenabled As Boolean = False
        Dim returnuser As Integer = users.loggedin
        Dim showbackupreminder As Boolean = False
        timerenabled = False

        'If backups go to the instrument memory no need to save anyway
        If config.maint.backupdestination = 1 Then
            Return cancel
        End If
        If config.maint.backupscheduled > classconfig.classmaint.backupschedules.none Then
            ' The reminder shows only when a backup schedule is set and its reminder time has
            ' passed.
            If Now > config.maint.backupreminder Then
                showbackupreminder = True
            End If
        End If
        If showbackupreminder Then
            'If timer is enabled then user is in a measurement screen, so disable timer and remember status
            If TimerHalfSecond.Enabled = True Then
                ' formLeaving and formReturning are paired. The return runs only if this call did
                ' the leaving.
                timerenabled = True
                formLeaving()
            End If
            Dim msg As String = lang.dialogsnext(600, 1) & vbCrLf & vbCrLf & lang.dialogsnext(602, 2)
            Dim opt As Byte
            Dim builder As New StringBuilder()
            ' The localised text carries a {0} placeholder that receives the last backup date in
            ' the configured format.
            builder.AppendFormat(msg, config.maint.backuplast.ToString(config.datetime.currentdateformat()))
            opt = msgpopup.showdialog(lang.names(290), builder.ToString(), lang.keyrefs(1) & ",," & lang.names(218) & "," & lang.keyrefs(21), 3, False, False, False, False, False, False, False)
            If opt = msgpopupresults.yesbutton Then
                Dim manage As Boolean
                'Determine if the operator is logged in or not
                manage = False
                If users.loggedin > 0 Then
                    'User logged in, so check rights
                    If (users.member(users.loggedin).rights And classusers.enumrights.MAINTENANCE) <> 0 Then
                        manage = False
                    Else
                        manage = True
                    End If
                Else
                    'User is not logged in
                    'Check to see if the New Login special case PIN is enabled, meaning all users can log in to manage with default PIN
                    If users.member(2).pin <> users.disablingpin() Then
                        'No, so an new user logging in would not have rights to manage users
                        manage = True
                    Else
                        'Yes, so create a temporary user account with manage rights
                        manage = False
                    End If
                End If
                'Log the user in if necessary
                If manage Then
                    If users.login(lang.names(290), globalheadercolour, "") = False Then
                        'Login cancelled
                        cancel = True
                    Else
                        'Login successful, so see if user has correct rights
                        If (users.member(users.loggedin).rights And classusers.enumrights.MAINTENANCE) = 0 Then
                            cancel = True
                            logininsuffientrights(lang.names(290))
                        End If
                    End If
                End If
                If cancel = False Then
                    ' A failed or abandoned backup cancels the calling action.
                    cancel = Not config.maint.backupnow(picPopup)
                End If
            ElseIf opt = msgpopupresults.yesandnotagainbutton Then
                ' This postpones the reminder by three hours instead of doing a backup.
                config.maint.backupreminder = Now.AddHours(3)
                syslog.add(classsyslog.types.message, "Backup filter reminder ignored.")

            Else
                cancel = True
            End If
            If timerenabled Then formReturning(True)
        End If
        'log user back in if needed
        users.loginuser(returnuser, "")
        Return cancel
    End Function

#End Region

#End Region

#Region "Events"

#Region "Buttons"

    Public Function pressed_zero() As Boolean

        ' Static keeps this flag across calls, so a second zero press while one is still running
        ' is ignored. It is cleared only after the whole sequence below has finished.
        Static Used As Boolean
        Dim cancel As Boolean
        Dim controltochange As PictureBox
        Dim currentkey As String
        Dim relogin As Boolean
        cancel = False
        relogin = False
        If Used = False Then
            Used = True

            ' Below operator protection the zero command sits on soft key A, otherwise on key B.
            ' This matches the colours chosen in setsoftkeybackcolour.
            If users.protectionlevel < classusers.protectionlevels.operator_ Then
                controltochange = picboxSoftA
                currentkey = softKeys(0)
            Else
                controltochange = picboxSoftB
                currentkey = softKeys(1)
            End If

            'If command is cancel (stop/Cancel), then switch it off the polarimeter and return
            If currentkey = lang.keyrefs(17) Then
                CancelReadingOrZero()
                drawMeasDisp(gform, True)
            Else

                'If command is zero, then close PC table and assume time has changed (zero is not allowed without login/user name) '
                ' or user has cancelled the login.
                If polsensor.autozero = 2 And currentkey <> "" Then
                    formLeaving()
                    globalheadercolour = COLOUR_BUTTON_PURPLE

                    'Ask for login if needed
                    If config.glp.loguser = 3 Or users.protectionlevel = classusers.protectionlevels.cfr Then
                        cancel = Not getOperatorData(result.user, lang.names(6))
                        If cancel = False Then
                            If (users.loggedinuser.rights And classusers.enumrights.ZERO) = 0 Then
                                cancel = True
                                logininsuffientrights("Zero")
                            End If
                            If users.keeploggedin = 0 Then
                                relogin = True
                            End If
                        End If
                    End If

                    'Save results
                    If cancel = False Then cancel = syslog.capacitywarnings(0)
                    If cancel = False Then
                        If config.record.mode = 2 Or config.record.mode = 3 Then
                            cancel = result.capacitywarnings(0)
                        End If
                    End If
                    If cancel = False Then cancel = backupreminder()

                    'Check if Span is late  '
                    If cancel = False Then
                        Dim TimeSinceSpan As TimeSpan
                        Dim WarningStr As String
                        WarningStr = "" 'Retain this line added as a fix

                        If config.calib.overdue(calib.current.lastspanday) = True Then
                            TimeSinceSpan = Now.Subtract(calib.current.lastspanday)
                            WarningStr = lang.dialogsnext(211, 2)
                            Dim builder As New StringBuilder()
                            ' Days counts whole days only. For example, 10 days and 23 hours since
                            ' the span shows as 10.
                            builder.AppendFormat(WarningStr, TimeSinceSpan.Days.ToString("0"))
                            ' Only the "yes and not again" answer continues and is logged. Any
                            ' other answer cancels the zero.
                            If msgpopup.showdialog(lang.dialogs(9), builder.ToString(), lang.keyrefsmuli(1, 0, 0, 21), 3, False, False, False, False, False, False, False) = msgpopupresults.yesandnotagainbutton Then
                                syslog.add(classsyslog.types.warning, "Calibration warning ignored. (" & TimeSinceSpan.Days.ToString & " days since last span)")
                            Else
                                cancel = True
                            End If
                        End If
                    End If

                    ' A user who is not kept logged in is logged out after the rights and warning
                    ' checks and before batch entry. Batch data is therefore asked without an
                    ' active login.
                    If relogin Then users.logoutuser()

                    'Get batch no.
                    If cancel = False Then cancel = Not getBatchData(result.batch, lang.names(6), True)

                    'Then zero
                    If cancel = False Then

                        If users.protectionlevel = classusers.protectionlevels.cfr Then
                            'Experimental version for CFR regulations
                            polsensor.pol.pause = False
                            polsensor.pol.zerorequested = True
                            polsensor.pol.clearbuffertimers()
                            drawMeasDisp(gform, True)

                        Else
                            ' The zero must not be taken while readings stream. This blocks the UI
                            ' thread until the sensor reports paused, and it does the same for
                            ' running after unpausing.
                            polsensor.pol.pause = True

                            'Wait for polarimeter streaming to stop
                            While polsensor.pol.status <> classPol.statuses.paused
                                Thread.Sleep(50)
                            End While

                            'Wait on zero button
                            If config.disp.reading = 1 Then
                                controltochange.BackColor = ColoursAverage(COLOUR_BUTTON_PURPLE, COLOUR_PALETTE_FLINTGREY_DOWN)
                            Else
                                controltochange.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
                            End If
                            controltochange.Refresh()

                            Dim bm7SegSmall() As Bitmap
                            ' Stability statuses 0 and 2 draw the placeholder dashes in blue. Any
                            ' other status uses the mid colour.
                            If result.stabstatus = optics.stabstatusvalue(0) Or result.stabstatus = optics.stabstatusvalue(2) Then
                                bm7SegSmall = globals.bm7seglargeblueonwhite
                            Else
                                bm7SegSmall = globals.bm7seglargemidonwhite
                            End If
                            ' Blanks a 480 by 112 strip under the header before the dashes are
                            ' drawn centred.
                            gform.FillRectangle(stdbrush, 0, headerheight + 4, 480, 112)
                            draw7seg(gform, "------", Width / 2, 53, bm7SegSmall)
                            zeropol(False)
                            result.reading = 0
                            ' The number format follows the display form of the selected method's
                            ' scale.
                            result.numformat = calcdform(scales.items(scales.findindex(methods.items(methods.selected).scale, True)).dform)
                            ondisplay = 0
                            ' The saved state goes through readingsaved before the zero calcpol
                            ' and ends as readingzeroed, with a redraw after each change.
                            result.saved = optics.enumsaved.readingsaved
                            drawMeasDisp(gform, True)
                            calcpol(True, True, optics.resultreadtypes.zero)
                            result.saved = optics.enumsaved.readingzeroed
                            drawMeasDisp(gform, True)
                            'If the user level has just changed, then need to update the softkeys
                            UpdateSoftkeys()
                            polsensor.pol.pause = False

                            'Wait for polarimeter streaming to resume
                            While polsensor.pol.status <> classPol.statuses.running
                                Thread.Sleep(50)
                            End While

                            controltochange.BackColor = COLOUR_BUTTON_PURPLE
                            controltochange.Refresh()

                        End If

                    End If
                    formReturning(False)
                End If

            End If
            Used = False
        End If

    End Function


    Public Function pressed_read() As Boolean
        Dim cancel As Boolean
        Dim relogin As Boolean
        Dim currentkey As String
        ' Reading always uses soft key A, whatever the protection level.
        currentkey = softKeys(0)
        cancel = False
        relogin = False
        'If command is cancel (stop/Cancel), then switch it off the polarimeter and return set display

        If currentkey = lang.keyrefs(17) Then
            CancelReadingOrZero()
            drawMeasDisp(gform, True)
        Else
            'If user scheme is being used (all except cfr), ie read: then exit screen and show login
            'screen and get username and batchno. '

            If currentkey <> "" Then
                formLeaving()
                ' In record mode 4 the operator is asked to log in only while statresults is
                ' empty, so only for the first reading of a series.
                If config.record.mode <> 4 Or (config.record.mode = 4 And statresults.count = 0) Then
                    cancel = Not getOperatorData(result.user, lang.dialogs(11))

                    'Check rights
                    If cancel = False Then
                        If (users.loggedinuser.rights And classusers.enumrights.READ) = 0 Then
                            logininsuffientrights("Read")
                            cancel = True
                        End If
                    End If
                    If users.keeploggedin = 0 Then
                        relogin = True
                    End If
                End If

                'Save results
                If cancel = False Then cancel = syslog.capacitywarnings(0)
                If cancel = False Then
                    ' Results capacity is checked in mode 3 always, but in mode 2 only at cfr
                    ' protection. pressed_zero checks both modes at any level.
                    If (users.protectionlevel = classusers.protectionlevels.cfr And config.record.mode = 2) Or config.record.mode = 3 Then
                        cancel = result.capacitywarnings(0)
                    End If
                End If

                'Backup filter reminder
                If cancel = False Then cancel = backupreminder()

                'Check if Span is late  '
                If cancel = False Then
                    Dim TimeSinceSpan As TimeSpan
                    Dim WarningStr As String
                    WarningStr = "" 'Retain this line added as a fix

                    If config.calib.overdue(calib.current.lastspanday) = True Then
                        TimeSinceSpan = Now.Subtract(calib.current.lastspanday)
                        WarningStr = lang.dialogsnext(211, 2)
                        Dim builder As New StringBuilder()
                        builder.AppendFormat(WarningStr, TimeSinceSpan.Days.ToString("0"))
                        If msgpopup.showdialog(lang.dialogs(9), builder.ToString(), lang.keyrefsmuli(1, 0, 0, 21), 3, False, False, False, False, False, False, False) = msgpopupresults.yesandnotagainbutton Then
                            syslog.add(classsyslog.types.warning, "Calibration warning ignored. (" & TimeSinceSpan.Days.ToString & " days since last span)")
                        Else
                            cancel = True
                        End If
                    End If
                End If

                If relogin Then
                    users.logoutuser()
                End If

                'Get batch no.
                If Not cancel Then cancel = Not getBatchData(result.batch, lang.dialogs(11), False)

                'Enter data for the scales that need input like, conc, purity etc
                If cancel = False Then cancel = Not getSpecialScaleData()

                If cancel = False Then
                    ' Record mode 5 hands reading to frmMulti and leaves no single reading on
                    ' screen. Other modes unpause the sensor and clear its buffer timers so a
                    ' fresh reading starts.
                    If config.record.mode = 5 Then
                        frmMulti.ShowDialog()
                        result.saved = optics.enumsaved.noreading
                    Else
                        polsensor.pol.pause = False
                        polsensor.pol.clearbuffertimers()
                        drawMeasDisp(gform, True)
                    End If
                End If
                formReturning(False)

            End If
        End If
        UpdateSoftkeys()

    End Function

    Public Function pressed_record() As Boolean

        Dim cancel = False
        ' An empty tag means the record key is inactive, so the press does nothing.
        If picboxSoftB_Tag <> "" Then

            formLeaving()
            globalheadercolour = COLOUR_BUTTON_BLUE
            If cancel = False Then
                cancel = backupreminder()
            End If

            If cancel = False Then saveorprintresult()
            formReturning(True)
        End If

    End Function

    ''' <summary>
    ''' Gets the value(s) for the special scales like, Specific Rotation, Concentration, Purity etc
    ''' </summary>
    ''' <returns>Boolean, True = values entered or none needed, False = cancel pressed</returns>
    Private Function getSpecialScaleData() As Boolean
        'True = all data entered, else False = canceled data entry
        getSpecialScaleData = True
        'Get the selected scale index
        Dim specScaleIndex As Integer = scales.findindex(methods.items(methods.selected).scale, True)
        'Setup special Scale data
        Select Case scales.items(specScaleIndex).equation
            ' Returns True when the scale needs no input. Purity asks when consts(1) is zero,
            ' while every other case asks when it is above zero.
            Case 102, 107 'Special Rotation eqn1 or eqn2
                If scales.items(specScaleIndex).consts(1) > 0 Then
                    getSpecialScaleData = specificrotationdata()
                End If
            Case 103 'Conc
                If scales.items(specScaleIndex).consts(1) > 0 Then
                    getSpecialScaleData = concdata()
                End If
            Case 104 'Purity
                If scales.items(specScaleIndex).consts(1) = 0 Then
                    getSpecialScaleData = puritydata()
                End If
            Case 105 'Perinvsucrose
                If scales.items(specScaleIndex).consts(1) > 0 Then
                    getSpecialScaleData = perinvsucrosedata()
                End If
            Case 106 'Percentage change
                If scales.items(specScaleIndex).consts(1) > 0 Then
                    getSpecialScaleData = percentchangedata()
                End If
            Case Else
        End Select

    End Function

#End Region


    Private Sub scheduledexport(ByVal exportsyslog As Boolean, ByVal exportsavedresults As Boolean, ByVal exportbackup As Boolean)

        Dim logopts As classconfig.classlogoptions
        Dim syslogopts As classconfig.classlogoptions
        Dim success As Boolean = True
        Dim syslogok As Boolean = False
        Dim savedresultsok As Boolean = False

        'Save the scheduled export configuration
        logopts = New classconfig.classlogoptions("savedresults")
        syslogopts = New classconfig.classlogoptions("syslog")
        config.savedresultsopts.copycontents(logopts)
        config.syslogopts.copycontents(syslogopts)

        'Make sure preserved log options have zero export filter and zero date times
        config.savedresultsopts = New classconfig.classlogoptions("savedresults")
        config.syslogopts = New classconfig.classlogoptions("syslog")

        'Restore preserved log options
        config.savedresultsopts.autoclear = logopts.autoclear
        config.savedresultsopts.format = logopts.format
        config.savedresultsopts.lastscheduled = logopts.lastscheduled

        config.syslogopts.autoclear = syslogopts.autoclear
        config.syslogopts.format = syslogopts.format
        config.syslogopts.lastscheduled = syslogopts.lastscheduled

        'First clear the exported flag for all records
        config.savedresultsopts.filter.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.no
        config.syslogopts.filter.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.no

        If success Then
            'Only perform export if something has been scheduled
            If exportsyslog Or exportsavedresults Or exportbackup Then
                'Display a message showing that polarimeter is frozen
                picExporting.Visible = True

                'Export backup
                If exportbackup Then
                    ' The backup goes first, then the syslog, then the saved results. The notice
                    ' stays up throughout.
                    perform_backupftp(config.maint.backuplast)
                End If

                'Export syslog
                If exportsyslog Then
                    syslogok = perform_exportsyslog(config.syslogopts.lastscheduled)
                End If

                'Export saved results
                If exportsavedresults Then
                    savedresultsok = perform_exportsavedresults(config.savedresultsopts.lastscheduled)
                End If

                picExporting.Visible = False
            End If
        End If

        ' Copies the preserved options back over the temporary ones, so the blank filter used for
        ' the export does not stay in the configuration. Only the lastscheduled and lastexported
        ' stamps below are then updated.
        syslogopts.copycontents(config.syslogopts)
        logopts.copycontents(config.savedresultsopts)
        If exportsyslog Then
            ' The times are stamped and saved only for the logs that were scheduled, lastexported
            ' only when the export worked.
            config.syslogopts.lastscheduled = Now
            If syslogok Then config.syslogopts.lastexported = Now
            config.syslogopts.save(True)
        End If

        If exportsavedresults Then
            config.savedresultsopts.lastscheduled = Now
            If savedresultsok Then config.savedresultsopts.lastexported = Now
            config.savedresultsopts.save(True)
        End If

    End Sub

    Public Function perform_exportsavedresults(ByRef lastscheduled As Date) As Boolean
        Dim a As Long
        Dim ok As Boolean
        Dim filename As String
        Dim filepath As String
        Dim Md5HashArray() As Byte
        ok = True

        a = result.count(config.savedresultsopts.filter, False)
        ' When no record matches the filter, ok stays True and lastscheduled is still moved to
        ' now, so the schedule advances with no file written.
        If a > 0 Then
            'Decide which format to output
            Dim yesterday As Date = Now.AddDays(-1)
            ' The name and folder use yesterday's date. On the first day of a month or year, the
            ' file therefore goes under the previous month's or year's folder.
            filename = instrument.serialno & "_" & yesterday.ToString("yyMMdd") & "_scheduled_savedresults"
            filepath = "\SDMemory\ADP400\User\Exported\" & yesterday.Year.ToString("0000") & "\" & yesterday.Month.ToString("00") & "\"

            If config.savedresultsopts.format = classconfig.classlogoptions.formats.pdf Then
                filename = filename & ".pdf"
                ok = pdfoutput.outputsavedresultlist(filename, filepath, picExporting, PictureBoxWait, config.savedresultsopts.filter)
            Else
                filename = filename & ".csv"
                ok = result.exporttocsv(picExporting, PictureBoxWait, filename, filepath, config.savedresultsopts.filter)
            End If

            'Mark the exported records
            If ok Then
                ok = result.markasexported(picExporting, PictureBoxWait, config.savedresultsopts.filter)

                'Clear the exported records
                If ok AndAlso config.savedresultsopts.autoclear <> classconfig.classlogoptions.autoclearoptions.none Then
                    ok = result.clearfiltered(picExporting, PictureBoxWait, config.savedresultsopts.filter)
                End If
            End If

            'Either add checksum to the syslog, or return the user an error message
            If ok Then
                ' VB bounds are inclusive, so this holds 16 bytes, the length of an MD5 digest.
                Md5HashArray = New Byte(15) {}

                If Md5HashCalcAndWriteFile(filepath & filename, Md5HashArray) Then
                    syslog.add(classsyslog.types.message, "Saved Results schedule exported (File " & filename & ", MD5 " & Md5HashFormat(Md5HashArray) & ")")
                End If

            End If

        End If

        'Save the last scheduled date time as now to prevent an export until the next report goes due
        If ok Then
            ' lastscheduled is ByRef, so this updates the caller's variable directly.
            lastscheduled = Now
        End If

        'Return true if successful
        Return (ok)

    End Function

#End Region

End Class
