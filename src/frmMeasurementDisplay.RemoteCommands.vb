Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs one remote-command session on a serial port, a TCP link or a USB serial link. It reads
    ''' one command byte, acts on it and sends a text reply. It then waits up to 500 ms for another
    ''' byte and ends the session if none arrives. The untyped ByRef port is either a SerialPort
    ''' object or a string channel name. Every read and write goes through the serialinterface_*
    ''' helpers with that same port.
    ''' </summary>
    Public Sub serialinterface(ByRef port)
        Dim bufbyte As Integer
        Dim x, y As Integer
        Dim factor As Double
        Dim c, k As Integer
        Dim read1 As classresult
        Dim rec As Long
        Dim sw As New Stopwatch
        Dim disx, portname, transmitstr As String
        Dim header() As String


        transmitstr = ""
        portname = ""

        ' A SerialPort object gets the plain popup. Otherwise port is treated as a channel name,
        ' "TCP" or "USBSERIAL", and any other name gets a third prefix. That name is also what the
        ' read/write helpers receive.
        If TypeOf port Is IO.Ports.SerialPort Then
            DrawPopupMessage(gform, lang.names(113), stdfont, "")
        Else
            portname = port
            If portname = "TCP" Then
                DrawPopupMessage(gform, lang.names(223) & " " & lang.names(113), stdfont, "")
            ElseIf portname = "USBSERIAL" Then
                DrawPopupMessage(gform, lang.names(364) & " " & lang.names(113), stdfont, "")
            Else
                DrawPopupMessage(gform, lang.names(215) & " " & lang.names(113), stdfont, "")
            End If
        End If

        CancelReadingOrZero()

        ' The header colour is set once for the whole session. Nothing in this routine resets it.
        globalheadercolour = COLOUR_HEADER_SUCCESS

        ' Each pass handles exactly one command byte. Some commands read further bytes themselves,
        ' so those extra bytes never reach this dispatch.
        Do
            bufbyte = serialinterface_readbyte(port)
            Select Case bufbyte
                Case 2  'terminal program start
                    ' The markers bracket the polbypass session, so a host can tell when raw
                    ' terminal traffic starts and ends.
                    serialinterface_writeline(port, ">Terminal On>")
                    polbypass(port)
                    serialinterface_writeline(port, "<Terminal Off<\r\n")
                Case 4 'shut down TCP connection
                    ' This only acts when a TCP client exists, so on other channels the byte has
                    ' no effect and gets no reply. The stream is closed before the client, and
                    ' both are set to Nothing so that later IsNothing checks see the link as
                    ' closed.
                    If Not IsNothing(mytcpclient) Then
                        serialinterface_writeline(port, "Closing.")
                        mytcpstream.Close()
                        mytcpstream = Nothing
                        mytcpclient.Close()
                        mytcpclient = Nothing
                    End If
                Case 13 'cr
                    ' variabledisplay fills disx with the formatted reading. The reply is space
                    ' separated, e.g. "12.34 S A N 0.5od 20.1'C", where the middle fields come
                    ' from the result's stability, scale and TC values.
                    Call variabledisplay(result.reading, result.numformat, disx)
                    Call serialinterface_writeline(port, disx & " " & result.stabstatus & " " & result.method.scale & " " & result.method.tc & " " & result.od.ToString("0.0") & "od " & result.temp(0).ToString("0.0") & "'C")
                Case 15 'si
                    ' The "1" line acknowledges the command before the result record itself is
                    ' written.
                    serialinterface_writeline(port, "1")
                    serialinterface_write(port, result.outputresulttoserial)
                Case 18 'dc2 'info
                    ' A second byte selects the serial number form. "2" (byte 50) sends it from
                    ' index 0, and any other byte skips the first two characters. The N subcommand
                    ' always stores a serial starting "PX", so "PX12345" is sent whole after "2",
                    ' or as "12345" otherwise.
                    bufbyte = serialinterface_readbyte(port)
                    If Chr(bufbyte) = "2" Then
                        bufbyte = 0
                    Else
                        bufbyte = 2
                    End If
                    serialinterface_writeline(port, " " & software.appcode & " " & instrument.model & " No." & instrument.serialno.Substring(bufbyte))
                Case 21 'nak
                    ' Saves method 0 without further prompting and replies "1" so the host knows
                    ' the save returned.
                    methods.items(0).save(False)
                    serialinterface_writeline(port, "1")
                Case 27 'esc Or FACTORY CAL SETTINGS
                    ' ESC is followed by a subcommand byte. Letters are matched in either case.
                    ' The last four branches compare raw control-code values instead.
                    bufbyte = serialinterface_readbyte(port)
                    If Chr(bufbyte) = "C" Or Chr(bufbyte) = "c" Then 'CALIBRATE 
                        serialinterface_writeline(port, "Factory calibrate(S)=?")
                        bufbyte = serialinterface_readbyte(port)
                        If Chr(bufbyte) = "S" Or Chr(bufbyte) = "s" Then
                            serialinterface_writeline(port, "Factory Span Aim=?")
                            ' The typed aim is applied with executespan and saved. The current
                            ' calibration is then assigned as the factory calibration and pushed
                            ' with sendpolcalib.
                            serialinterface_inputsingle(port, factor)
                            executespan(factor)
                            calib.save()
                            calib.factory = calib.current
                            serialinterface_writeline(port, "Spanned, constant = " & calib.current.spanconst.ToString)
                            serialinterface_writeline(port, "           vledsp = " & calib.current.vledsp.ToString)
                            sendpolcalib()
                        End If
                    ElseIf Chr(bufbyte) = "D" Or Chr(bufbyte) = "d" Then 'DRIFT RUN
                        serialinterface_writeline(port, "Factory driftrun, interval (secs)=?")
                        ' The interval in seconds arrives as a single byte in bufbyte. The drift
                        ' loop below reads bufbyte as that interval on every pass.
                        serialinterface_inputbyte(port, bufbyte)
                        serialinterface_write(port, "time,date,phase,phaseavg,phasefreq,cvled,polbuf,leveldb,absod,odz,od,phasefreq,motorfluc,motorv,temp[TEMPDEGC],temp[TEMPPCB],")
                        serialinterface_write(port, "phasezero,phaseod,phaserange,phasetc,phasespanned,phasemulti,degree,reading,taim,TPPRISM,TPEXTAMB,TPSPARE1,TPSPARE2,TPCOMBIN,TPPCONT,TPPHOT,")
                        serialinterface_writeline(port, "FanPower,PCBTemp,VOut,VOutMon")
                        ' Rows repeat until the host sends any byte. The stopwatch is restarted at
                        ' the top of each pass, so the wait below covers the time spent collecting
                        ' and writing too.
                        Do Until serialinterface_dataavailable(port)
                            sw.Reset()
                            sw.Start()

                            pol.collect()
                            calcpol(True, True, resultreadtypes.measurement)

                            serialinterface_write(port, result.time & "," & result.vdate & "," & pol.phaseavg.ToString("E6") & "," & pol.phase.ToString("E6") & "," & _
                                                                   pol.phasefreq.ToString("E6") & "," & pol.cvled.ToString("E6") & "," & _
                                                                   pol.polbuf.ToString & "," & pol.leveldb.ToString("E6") & "," & pol.absod.ToString("E6") & "," & pol.odz.ToString("E6") & "," & pol.od.ToString("E6") & ",")

                            serialinterface_write(port, pol.phasefreq.ToString("E6") & "," & pol.motorfluc.ToString("E6") & "," & pol.motorv.ToString("E6") & "," & pol.temps(0).ToString("E6") & "," & pol.temps(1).ToString("E6") & ",")

                            serialinterface_write(port, workings.phasezero.ToString("E6") & "," & workings.phaseod.ToString("E6") & "," & workings.phaserange.ToString & "," & workings.phasetc.ToString("E6") & "," & workings.phasespan.ToString("E6") & "," & workings.phasemulti.ToString("E6") & "," & workings.degree.ToString("E6") & "," & result.reading.ToString("E6") & ",")

                            serialinterface_write(port, teccontrol.taim.ToString & ",")
                            ' Seven TEC temperatures, indices 0 to 6, are written in general
                            ' format, each followed by a comma.
                            For x = 0 To 6
                                serialinterface_write(port, teccontrol.tempdegc(x).ToString("G") & ",")

                            Next
                            serialinterface_write(port, tecdatablocktx.fanpower.ToString & "," & tecdatablockrx.pcbtemp.ToString & ",")
                            serialinterface_writeline(port, tecdatablockrx.volt(0).ToString & "," & tecdatablockrx.volt(1).ToString)
                            ' This busy-waits until the interval has elapsed since the pass began,
                            ' e.g. bufbyte 5 waits until 5000 ms. If the pass already took longer,
                            ' the next row starts at once.
                            While sw.ElapsedMilliseconds <= CInt(bufbyte) * 1000
                                'waiting
                            End While
                        Loop
                        ' This consumes the byte that stopped the loop, so it is not dispatched as
                        ' a new command.
                        bufbyte = serialinterface_readbyte(port)
                        serialinterface_writeline(port, "Factory driftrun finished")
                    ElseIf Chr(bufbyte) = "N" Or Chr(bufbyte) = "n" Then  'SERIAL NO
                        ' The serial number is always "PX" plus exactly five further bytes. The
                        ' loop runs 2 to 6, which is five passes, and bufbyte serves only as the
                        ' counter.
                        instrument.serialno = "PX"

                        For bufbyte = 2 To 6
                            instrument.serialno = instrument.serialno & Chr(serialinterface_readbyte(port))
                        Next

                        instrument.save()

                        serialinterface_writeline(port, "serialno=" & instrument.serialno)
                    ElseIf Chr(bufbyte) = "T" Or Chr(bufbyte) = "t" Then  'DUMP TCODATABLOX
                        ' One CSV line of the current raw measurement state, with no header. Most
                        ' values are in E6 format.
                        serialinterface_writeline(port, pol.leveldb.ToString("E6") & "," & pol.level.ToString("E6") & "," & pol.cvled.ToString("E6") & "," & pol.polbuf.ToString & "," & pol.phase.ToString("E6") & "," & _
                                                 pol.phaseavg.ToString("E6") & "," & workings.degree.ToString("E6") & "," & result.reading.ToString("E6") & "," & _
                                                 pol.temps(0).ToString("E6") & "," & pol.temps(1).ToString("E6") & "," & _
                                                 pol.absod.ToString("E6") & "," & pol.odz.ToString("E6") & "," & pol.od.ToString("E6") & "," & _
                                                 pol.motorv.ToString("E6") & "," & pol.motorfluc.ToString("E6") & "," & pol.phasefreq.ToString("E6"))

                    ElseIf Chr(bufbyte) = "W" Or Chr(bufbyte) = "w" Then  'WAVELENGTH CONSTANT
                        serialinterface_writeline(port, "wavconst=" & calib.wavconst.ToString)
                        serialinterface_writeline(port, "change (Y/N)=?")
                        ' Only Y or y leads to reading a new constant. Any other byte leaves
                        ' wavconst unchanged, and the current value is still shown above.
                        bufbyte = serialinterface_readbyte(port)
                        If Chr(bufbyte) = "Y" Or Chr(bufbyte) = "y" Then
                            serialinterface_writeline(port, "wavconst=?")
                            serialinterface_inputdouble(port, calib.wavconst)
                            serialinterface_writeline(port, "wavconst=" & calib.wavconst.ToString)
                        End If
                    ElseIf bufbyte = 19 Then 'dc3 measurement run dump saved readings
                        ' The TEC control is paused for the whole download and released after the
                        ' loop.
                        teccontrol.pause = True
                        ' The host receives the record count first. After each record it must
                        ' reply "1" (byte 49) to get the next one, and any other byte stops the
                        ' transfer. c is 1-based, so with rec=3, indices 0, 1 and 2 are loaded.
                        rec = result.noofsavedresults(True)
                        serialinterface_writeline(port, rec.ToString)
                        bufbyte = 49
                        c = 1
                        ' One classresult instance is reused for every record loaded in this loop.
                        read1 = New classresult
                        Do While c <= rec And bufbyte = 49
                            read1.loadfromdatabase(c - 1, True, True)

                            serialinterface_write(port, read1.outputresulttoserial)

                            bufbyte = serialinterface_readbyte(port)

                            c += 1
                        Loop

                        Call DB_Open(False, "", "")

                        ' The download is logged only if every record was acknowledged. For rec=3,
                        ' c reaches 4 only after the third "1".
                        If c > rec Then
                            syslog.add(classsyslog.types.resultsave, "Saved results downloaded.")
                        End If

                        teccontrol.pause = False
                    ElseIf bufbyte = 20 Then 'dc4 clear measurement run data
                        ' "1" is sent before and after clearall, so the host can tell the clear
                        ' started and finished.
                        serialinterface_write(port, "1")
                        result.clearall()
                        serialinterface_writeline(port, "1")
                        syslog.add(classsyslog.types.resultsave, "Saved result cleared.")
                    ElseIf bufbyte = 21 Then 'nak Or log dump
                        teccontrol.pause = True
                        ' The count uses a Nothing filter. c is 0-based here, unlike the result
                        ' dump.
                        rec = syslog.count(CType(Nothing, classconfig.classlogoptions.classfilteroptions), False)
                        serialinterface_writeline(port, rec.ToString)
                        bufbyte = 49
                        c = 0
                        Do While c < rec And bufbyte = 49
                            syslog.load(c, True)
                            ' Each log entry goes out as five CRLF-terminated lines: the numeric
                            ' type, date, time, user and text.
                            transmitstr = CByte(syslog.type).ToString & ControlChars.CrLf
                            transmitstr = transmitstr & syslog.datestr & ControlChars.CrLf
                            transmitstr = transmitstr & syslog.timestr & ControlChars.CrLf
                            transmitstr = transmitstr & syslog.username & ControlChars.CrLf
                            transmitstr = transmitstr & syslog.text & ControlChars.CrLf
                            serialinterface_write(port, transmitstr)
                            bufbyte = serialinterface_readbyte(port)
                            c += 1
                        Loop
                        syslog.close()
                        ' This log entry is written whether or not every entry was acknowledged.
                        syslog.add(classsyslog.types.resultsave, "System log downloaded.")
                        teccontrol.pause = False
                    ElseIf bufbyte = 22 Then 'syn clear system log
                        ' Same "1"-before/"1"-after handshake as the result clear.
                        serialinterface_write(port, "1")
                        syslog.clear()
                        serialinterface_writeline(port, "1")
                        syslog.add(classsyslog.types.resultsave, "System log cleared.")
                    End If

                Case 67, 99 'C Set Span value
                    ' Zero and span are refused unless autozero equals 2.
                    If autozero = 2 Then
                        serialinterface_writeline(port, "Calibrate(Z/S)=?")
                        bufbyte = serialinterface_readbyte(port)
                        ' Zero is accepted as z or Z. A zeropol is followed by calcpol, then one
                        ' fresh collect and a second calcpol with the zero read type.
                        If (bufbyte = &H7A) Or (bufbyte = &H5A) Then 'z or Z
                            zeropol(False)
                            calcpol(False, True, resultreadtypes.zero)
                            pol.collect()
                            calcpol(False, True, resultreadtypes.zero)
                            serialinterface_writeline(port, "Zeroed")
                        ElseIf (bufbyte = &H73) Or (bufbyte = 83) Then 's Or S
                            ' Spanning is allowed only when the selected method's scale equation
                            ' is at most 101. The refusal message names the scales involved.
                            If methods.selectedmethod.scaleequation <= 101 Then
                                ' The method selection and read response are saved here so they
                                ' can be restored after the span, whatever its outcome.
                                x = methods.selected
                                y = config.read.response
                                ' bufbyte becomes a proceed flag. It stays 1 unless the
                                ' stabilising wait is aborted.
                                bufbyte = 1

                                serialinterface_writeline(port, "Span Aim=?")
                                serialinterface_inputsingle(port, factor)

                                If methods.usemethods Then
                                    methods.selected = 1
                                End If

                                ' The read response is raised to at least 2 for the span and
                                ' lowered again below only if it was changed.
                                If config.read.response < 2 Then
                                    config.read.response = 2
                                    updatereadresponse()
                                End If

                                calib.backup()
                                pol.collect()

                                'wait until stable
                                If pol.polbufstatus < classPol.polbufstatuses.stable Then
                                    serialinterface_writeline(port, "Stabilising...")

                                    ' Polls every 100 ms with no timeout. The loop stops once the
                                    ' readings are stable or any byte arrives from the host.
                                    Do While pol.polbufstatus < classPol.polbufstatuses.stable And Not serialinterface_dataavailable(port)
                                        Threading.Thread.Sleep(100)

                                        pol.collect()
                                    Loop

                                    'check for abort
                                    If serialinterface_dataavailable(port) Then
                                        ' The abort byte is consumed and the flag cleared, so the
                                        ' check below skips the span.
                                        bufbyte = serialinterface_readbyte(port)
                                        serialinterface_writeline(port, "Cancelled")
                                        bufbyte = 0
                                    End If
                                End If

                                'check again
                                If bufbyte And (pol.polbufstatus = classPol.polbufstatuses.stable) Then
                                    executespan(factor)
                                    ' The aim is stored divided by consts(1) of the selected
                                    ' method's scale. For example, an aim of 100 with consts(1) =
                                    ' 2 stores 50.
                                    calib.current.spanaim = factor / scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(1)
                                    calib.save()
                                    calcpol(True, True, resultreadtypes.span)
                                    sendpolcalib()
                                    ' Marks the current result as a spanned reading after the
                                    ' calibration is saved and sent.
                                    result.saved = enumsaved.readingspanned

                                    serialinterface_writeline(port, "Spanned")
                                End If

                                If y <> config.read.response Then
                                    config.read.response = y

                                    updatereadresponse()
                                End If

                                ' The original selection is restored in every case, including a
                                ' cancelled or unstable span.
                                methods.selected = x
                            Else
                                serialinterface_writeline(port, "Can only span with 'A or 'Z scales selected.")
                            End If
                        Else
                            serialinterface_writeline(port, "Cancelled")
                        End If
                    Else
                        serialinterface_writeline(port, "Unable to calibrate as initial stabilisation has not completed.")
                    End If

                Case 68, 100 'd DRIFT RUN
                    serialinterface_writeline(port, "Drift run, interval(secs)=?")
                    ' As in the factory drift run, the interval is one byte in seconds and is held
                    ' in bufbyte.
                    serialinterface_inputbyte(port, bufbyte)
                    serialinterface_writeline(port, "time,date,reading,status,scale,tc,od,temperature")
                    Do Until serialinterface_dataavailable(port)
                        pol.collect()
                        calcpol(True, True, resultreadtypes.measurement)
                        Call variabledisplay(result.reading, result.numformat, disx)

                        serialinterface_writeline(port, result.time & "," & result.vdate & "," & result.formattedreading & "," & result.stabstatus & "," & result.method.scale & "," & result.method.tc & "," & result.od.ToString("0.0") & "," & result.temp(0).ToString("0.0"))

                        ' The wait comes after each row's work, so the period is the interval plus
                        ' the collect and write time. An interval of 0 gives back-to-back rows.
                        DozeMS(CInt(bufbyte) * 1000)

                    Loop
                    serialinterface_writeline(port, "Drift run finished")
                    ' The stop byte is consumed after the finished message, so it is not
                    ' dispatched as a command.
                    bufbyte = serialinterface_readbyte(port)
                Case 72, 104 'h 
                    ' Help text varies only for ADS instruments, which list an extra scale and an
                    ' extra TC option. header is a one-element array holding the TC line.
                    disx = "1 = degree angular ('a), and 2 = degree sugar ('z)"
                    header = New String() {"1 = none (nc), 2 = sugar (sc), and 3 = quartz (qc)"}
                    If instrument.isADS() Then
                        disx = "1 = degree angular ('a), 2 = degree sugar ('z), and 3 = purity (pu)"
                        header = New String() {"1 = none (nc), 2 = sugar (sc), 3 = quartz (qc), and 4 = tropical sugar (tc)"}
                    End If
                    serialinterface_writeline(port, instrument.model & " Serial Command Help")
                    serialinterface_writeline(port, "Chr    ASCII  Description")
                    serialinterface_writeline(port, "-----  -----  -------------------------------------------------------------")
                    serialinterface_writeline(port, " ^M    13     Outputs a measurement string.")
                    serialinterface_writeline(port, "                Format: READING STABILITY SCALEID TCID ODod TEMP'C")
                    serialinterface_writeline(port, " ^R+1  18+49  Outputs the instruments details.")
                    serialinterface_writeline(port, "                Format:  SOFTWAREVERSION MODELNAME No.SERIALNO")
                    serialinterface_writeline(port, " ^R+2  18+50  Outputs the instruments details (with serial prefix).")
                    serialinterface_writeline(port, "                Format:  SOFTWAREVERSION MODELNAME No.PFSERIALNO")
                    serialinterface_writeline(port, " C+S   67+83  Spans the instrument, enter the aim value when prompted.")
                    serialinterface_writeline(port, " C+Z   67+90  Zeros the instrument.")
                    serialinterface_writeline(port, " D     68     Selects the remote driftrun function, enter an interval when")
                    serialinterface_writeline(port, "              prompted in seconds.")
                    serialinterface_writeline(port, "                Format: TIME, DATE, READING, STABILITY, SCALEID, TCID, OD, TEMP")
                    serialinterface_writeline(port, " R     82     Outputs a measurement string in CSV format.")
                    serialinterface_writeline(port, "                Format: TIME, DATE, READING, STABILITY, SCALEID, TCID, OD, TEMP")
                    serialinterface_writeline(port, " S     83     Selects the reading scale.")
                    serialinterface_writeline(port, "                " & disx)
                    serialinterface_writeline(port, " T     84     Selects the temperature compensation mode (TC).")
                    serialinterface_writeline(port, "                " & header(0))
                    serialinterface_writeline(port, "")
                Case 75, 107 'k
                    serialinterface_writeline(port, "keyboard=" & instrument.disabledkeypad.ToString & " [0=enable / 1=disable]?")
                    ' The key byte minus 48 is stored directly, so "0" gives 0 and "1" gives 1.
                    ' Any other byte is stored as its offset from "0", e.g. "5" gives 5.
                    bufbyte = serialinterface_readbyte(port)
                    instrument.disabledkeypad = bufbyte - 48
                    instrument.save()
                    serialinterface_writeline(port, "keyboard=" & instrument.disabledkeypad.ToString)
                Case 82, 114 'r
                    ' The service setting switches between a short numeric form with scale and TC
                    ' ids and the timestamped form with the formatted reading.
                    If config.service.aromaserialoutput Then
                        serialinterface_writeline(port, result.reading.ToString("0.00") & "," & result.stabstatus & "," & result.method.scaleid & "," & result.method.tcid & "," & result.od.ToString("0.0") & "," & result.temp(0).ToString("0.0"))
                    Else
                        serialinterface_writeline(port, result.time & "," & result.vdate & "," & result.formattedreading & "," & result.stabstatus & "," & result.method.scale & "," & result.method.tc.ToString & "," & result.od.ToString("0.0") & "," & result.temp(0).ToString("0.0"))
                    End If
                Case 83, 115 's
                    If methods.usemethods = 0 Then
                        ' Choices are capped at 9 because the selection is a single ASCII digit.
                        If scales.items.Count < 10 Then k = scales.items.Count Else k = 9
                        serialinterface_writeline(port, "Scale(1.." & k.ToString & ")=?")

                        bufbyte = serialinterface_readbyte(port)
                        ' Bytes "1" to the digit for k map to list index 0 to k-1. For example,
                        ' with k=4, "3" (51) selects index 2. Other bytes leave the scale
                        ' unchanged, but the current scale is still recalculated and reported.
                        If bufbyte >= 49 And bufbyte <= (k + 48) Then
                            methods.items(0).scale = scales.items(bufbyte - 49).name
                            methods.items(0).save(False)
                        End If
                        calcpol(False, True, resultreadtypes.measurement)
                        serialinterface_writeline(port, "Scale: (" & (scales.findindex(methods.items(0).scale, True) + 1).ToString & ") " & scales.returnid(methods.items(0).scale))
                    Else
                        serialinterface_writeline(port, "Unable to change scale as methods are in use.")
                    End If
                ' Only uppercase T (84) selects the TC here. Lowercase t (116) is a separate
                ' status query.
                Case 84 'T
                    If methods.usemethods = 0 Then
                        ' Same single-digit cap and byte-to-index mapping as the scale command.
                        If tcs.items.Count < 10 Then k = tcs.items.Count Else k = 9
                        serialinterface_writeline(port, "TC(1.." & k.ToString & ")=?")

                        bufbyte = serialinterface_readbyte(port)
                        If bufbyte >= 49 And bufbyte <= (k + 48) Then
                            methods.items(0).tc = tcs.items(bufbyte - 49).name
                            methods.items(0).save(False)
                        End If
                        calcpol(False, True, resultreadtypes.measurement)
                        serialinterface_writeline(port, "TC: (" & (tcs.findindex(methods.items(0).tc, True) + 1).ToString & ") " & tcs.returnid(methods.items(0).tc))
                    Else
                        serialinterface_writeline(port, "Unable to change TC as methods are in use.")
                    End If
                Case 80 'P
                    serialinterface_writeline(port, "P")
                    ' A second byte selects the action. "C" (67) reads a 1-based profile number,
                    ' and "I" (73) lists the profiles. Anything else cancels.
                    bufbyte = serialinterface_readbyte(port)
                    If (bufbyte = 67) Then
                        serialinterface_inputshort(port, x)
                        ' The host number is 1-based and stored 0-based, e.g. 2 selects
                        ' methods.items(1).
                        If (x >= 1 And x <= methods.items.Count) Then
                            methods.selected = x - 1
                            serialinterface_writeline(port, "profile=" & methods.items(methods.selected).name & " (" & scales.items(scales.findindex(methods.items(methods.selected).scale, True)).id & "," & tcs.items(tcs.findindex(methods.items(methods.selected).tc, True)).id & ")")
                            ' Selecting a profile marks the current result as having no reading.
                            result.saved = enumsaved.noreading
                        Else
                            serialinterface_writeline(port, "Incorrect")
                        End If
                    ElseIf bufbyte = 73 Then
                        serialinterface_writeline(port, "current profile: " & methods.items(methods.selected).name)
                        serialinterface_writeline(port, "no of profiles: " & methods.items.Count)
                        ' This list prints 0-based indices, while the "C" selection above expects
                        ' 1-based numbers.
                        For x = 0 To methods.items.Count - 1
                            serialinterface_writeline(port, "profile[" & x.ToString & "]=" & methods.items(x).name)
                        Next
                    Else
                        serialinterface_writeline(port, "Cancelled")
                    End If
                Case 116 't
                    ' Replies with one letter. "X" means Peltier control is not enabled. Otherwise
                    ' "Y" means status 0 and "N" means any other status.
                    If peltiercontrol = 1 And config.temp.mode Then
                        If peltier.status = 0 Then
                            disx = "Y"
                        Else
                            disx = "N"
                        End If
                    Else
                        disx = "X"
                    End If
                    serialinterface_writeline(port, disx)
            End Select

            ' After each command the session waits up to 500 ms for another byte. If a byte
            ' arrives in that window the outer loop runs again, and if not the session ends.
            sw.Reset()
            sw.Start()

            Do Until (serialinterface_dataavailable(port)) Or (sw.ElapsedMilliseconds >= 500)
            Loop

            sw.Stop()
        Loop While serialinterface_dataavailable(port)

        ' pol.pause, ondisplay and a repaint are reset once on exit, after the last command.
        pol.pause = False

        ondisplay = 0

        Refresh()

    End Sub

End Class
