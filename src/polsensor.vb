' Drives a polarimeter sensor board over one shared serial port, ComPol, which AssignComPort must
' create before any other routine here writes to it. Most command routines flush the input buffer,
' write a short command, then read line replies through inputstringcompol, and most return early
' with only a pause when config.service.emulatedpol is set. classPol holds the latest sensor
' values; its start method runs a background loop that polls collect, derives a buffer-fill status
' from two stopwatches, and zeroes the reading through the module-level autozero state.
' clearbuffertimers pauses that loop before resetting the timers, so the caller and the thread
' never change them together.
Imports System.IO.Ports
Module polsensor

    ''' <summary>
    ''' Single shared instance: module routines set pol.running on it, and the polling thread calls
    ''' pol.collect on it rather than on its own instance.
    ''' </summary>
    Public pol As New classPol
    ''' <summary>
    ''' Zeroing state for the polling thread: it starts at detect, and the thread zeroes once the
    ''' buffer is stable and then moves to done; after that only a requested zero runs. No shown
    ''' code sets the execute value.
    ''' </summary>
    Public autozero As Byte = AUTOZERODETECT
    Public Const AUTOZERODETECT As Byte = 0
    Public Const AUTOZEROEXECUTE As Byte = 1
    Public Const AUTOZERODONE As Byte = 2

    ''' <summary>
    ''' Created by AssignComPort, which closes it again before it returns.
    ''' </summary>
    Public ComPol As SerialPort

    Public Sub flushcompol()
        ' Drops unread bytes so the next read sees only the reply to the command about to be sent.
        ComPol.DiscardInBuffer()
    End Sub

    ''' <summary>
    ''' Passes the port, the fixed 10 and False to inputstring, and the timeout in seconds. When a
    ''' reply arrives, its final character is removed, so "status=on" plus one trailing character
    ''' compares equal to "status=on". An empty reply stays empty, and indata is left untrimmed when
    ''' inputstring returns False.
    ''' </summary>
    Public Function inputstringcompol(ByRef indata As String, Optional ByVal timeoutsec As Integer = 10) As Boolean

        Dim responded As Boolean

        responded = inputstring(indata, ComPol, 10, False, timeoutsec)
        If responded Then
            If indata.Length > 0 Then
                indata = indata.Substring(0, indata.Length - 1)
            End If
        End If
        Return responded

    End Function

    ''' <summary>
    ''' Polls BytesToRead every 50 ms for up to one second and reads a byte only when one is
    ''' waiting. It returns False and leaves indata unchanged if nothing arrived, so callers never
    ''' block in ReadByte until the port's read timeout.
    ''' </summary>
    Private Function readinbytecompol(ByRef indata As Byte) As Boolean

        Dim endtime As DateTime

        '******************************************************************
        'This function is to ensure that a read is done correctly
        '******************************************************************

        endtime = Now.AddSeconds(1)
        Do While ComPol.BytesToRead = 0 And Now < endtime
            Threading.Thread.Sleep(50)
        Loop
        If ComPol.BytesToRead > 0 Then
            indata = ComPol.ReadByte
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' The first loop repeats "S?" until it sees "status=on", which marks the board as running, or
    ''' sees "status=off" followed by "waking up..." after "S1". Only the waking path goes on to the
    ''' Chr(5) handshake. The result is pol.running, which this routine sets True only on
    ''' "status=on" or on a byte 6 reply.
    ''' </summary>
    Public Function switchpolon() As Boolean

        '****************************************************
        'Sends the command to switch on the polarimeter into
        'high sensitivity mode. May not succeed due to the
        'general unreliability of the polarimeter board
        'Success depends upon how the command is received and
        'read back. Also may fail due to the data returned
        'indicating what message it was in response to; the
        'response to the high-sens switch on is not as
        'expected.
        '****************************************************
        'The new communication structure so far!
        '****************************************************
        Dim indata As Byte
        Dim responded As Boolean = False
        Dim success As Boolean
        Dim resp As String = ""
        Dim comcount As Integer = 0
        Dim buf1 As Byte = 0
        Dim buf2 As Byte = 0

        ' Emulated mode returns True after the pause without touching pol.running.
        If config.service.emulatedpol Then
            DozeMS(1000)
            Return True
        End If

        ' This loop has no retry limit: it repeats until one of the two expected replies arrives.
        Do
            flushcompol()
            ComPol.Write("S?")
            DozeMS(25)
            success = inputstringcompol(resp, 10)
            If resp = "status=off" Then
                ComPol.Write("S1")
                DozeMS(25)
                success = inputstringcompol(resp, 10)
                If resp = "waking up..." Then
                    responded = True
                End If
            ElseIf resp = "status=on" Then
                responded = True
                pol.running = True
            End If
        Loop Until responded
        If resp = "waking up..." Then

            responded = False
            ' Bounds the handshake at 10 seconds. On timeout responded stays False and pol.running
            ' is not changed here.
            Dim waitwatch As New Stopwatch : waitwatch.Start()
            Do
                flushcompol()
                ComPol.Write(Chr(5))
                comcount += 1
                If readinbytecompol(indata) Then ' A2DL.dll is less strict than the RFM.dll version and will attempt to return the 1 byte from the buffer which may none;
                    ' i.e. be sure that we have read something to avoid waiting read 1/2 second for the read timeout
                    If indata = 6 Then
                        ' After byte 6, up to two more bytes are taken (the second only if the
                        ' first arrived). The pause and flush then drop anything else, so the next
                        ' command starts with an empty buffer.
                        If readinbytecompol(buf1) Then readinbytecompol(buf2)
                        DozeMS(250)
                        flushcompol()
                        responded = True
                        pol.running = True
                    End If
                End If
            Loop Until responded = True Or waitwatch.Elapsed.TotalSeconds >= 10
        End If
        ' When the board was already on, pol.running is set in the loop above.
        Return pol.running

    End Function
    ''' <summary>
    ''' Sends "S?" and returns True at once if the reply is exactly "status=off". Otherwise it sends
    ''' "S0" and expects "waiting...". Any path that does not reach a Return gives the Boolean
    ''' default, False.
    ''' </summary>
    Public Function switchpoloff() As Boolean

        '********************************************
        'Sends the command to switch off the high-sens
        'mode of the polarimeter. May fail for reasons
        'as stated in prev function.
        '********************************************

        Dim responded As Boolean
        Dim resp As String = ""

        If config.service.emulatedpol Then
            DozeMS(300)
            Return True
        End If
        flushcompol()
        ComPol.Write("S?")
        responded = inputstringcompol(resp, 10)
        ' Any other reply, including none at all, leads to sending "S0".
        If resp <> "status=off" Then
            ComPol.Write("S0")
            DozeMS(50)
            responded = inputstringcompol(resp, 10)
            If resp = "waiting..." Then
                pol.running = False
                Return True
            Else
                ' The failure dialog is shown up to four times. Emulation is switched on only if
                ' the four results are exactly 8, 4, 2 and 8, in that order; any other result ends
                ' the chain.
                If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbCrLf & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False, False, False) = 8 Then
                    If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbCrLf & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False, False, False) = 4 Then
                        If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbCrLf & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False, False, False) = 2 Then
                            If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbCrLf & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False, False, False) = 8 Then
                                msgpopup.showdialog("System Message", "Demonstration mode activated.", ", , ,OK", 2, False, False, False, False, False, False, False)
                                ' From here on, every routine that tests emulatedpol takes its
                                ' emulated branch; the change is then saved through
                                ' config.service.save.
                                config.service.emulatedpol = 1
                                config.service.save(True)
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
        Else : Return True
        End If

    End Function

    ''' <summary>
    ''' Uses COM2 for the two listed SOM types and COM3 for all others, at 19200 baud, 8 data bits,
    ''' no parity and one stop bit. A board counts as found only if "S?" is answered with
    ''' "status=off" or "status=on". The port is closed before returning in every case.
    ''' </summary>
    Public Function AssignComPort() As Boolean
        Dim polSuccess As Boolean = False
        Dim com2 As Boolean = False
        Dim failPol As Boolean = False
        Dim finished As Boolean
        Dim resp As String

        If (Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53) Or (Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul) Then
            ComPol = New SerialPort("COM2", 19200, Parity.None, 8, StopBits.One)
        Else
            ComPol = New SerialPort("COM3", 19200, Parity.None, 8, StopBits.One)
            ' While com2 is True, COM3 is open and the COM2 fallback has not yet been tried.
            com2 = True
        End If

        ' This loop runs at most twice: only a silent COM3 sets finished to False, and that also
        ' clears com2.
        Do
            finished = True
            With ComPol
                ' The port is configured only when it is not already open, so the replacement COM2
                ' port gets the same settings.
                If Not .IsOpen Then
                    .Handshake = Handshake.None
                    .NewLine = vbCrLf
                    .ReadTimeout = 2000
                    .Open()
                End If
            End With
            flushcompol()
            ComPol.Write("S?")
            resp = ""
            ' A one-second timeout keeps probing short when no board is on the port.
            If Not inputstringcompol(resp, 1) Then
                If com2 = True Then
                    ComPol.Close()
                    ComPol = New SerialPort("COM2", 19200, Parity.None, 8, StopBits.One)
                    com2 = False
                    finished = False
                Else
                    failPol = True
                End If
            Else
                If resp = "status=off" Or resp = "status=on" Then
                    polSuccess = True
                Else
                    failPol = True
                End If
            End If
        Loop Until finished
        ' The dialog is shown once, after the loop, whether the board was silent or gave an
        ' unexpected reply.
        If failPol Then msgpopup.showdialog("System Message", "Unable to find polarimeter controller PCB.", "", 9, False, False, False, False, False, False, False)

        If ComPol.IsOpen Then ComPol.Close() ' necessary as there is no newer V of PEG which deals with the port closing and locking problem
        Return polSuccess

    End Function
    ''' <summary>
    ''' Sends "A", reads one reply, then sends the value as decimal text ending in Chr(13); for
    ''' example, 16 is sent as "16" followed by Chr(13). The result reflects only whether the second
    ''' reply arrived, and its text is not checked.
    ''' </summary>
    Public Function sendAv(ByVal new_av As Integer) As Boolean

        Dim success As Boolean
        Dim resp As String = ""

        If config.service.emulatedpol Then
            DozeMS(600)
            Return True
        End If

        ' The pause comes before the flush, so bytes that arrive during it are discarded too.
        DozeMS(400) '29/7/10
        flushcompol()
        ComPol.Write("A")

        DozeMS(50)
        success = inputstringcompol(resp, 10)
        ComPol.Write(new_av.ToString & Chr(13))
        success = inputstringcompol(resp, 10)
        flushcompol()

        Return success

    End Function
    ''' <summary>
    ''' Sends new_serial from its third character on and then checks the echo. For example,
    ''' "AB12345" sends "12345", and reply positions 11 to 15 must read "12345". new_serial needs at
    ''' least seven characters, or Substring throws.
    ''' </summary>
    Public Function sendserialno(ByVal new_serial As String) As Boolean

        Dim i As Integer
        Dim success As Boolean
        Dim resp As String = ""

        'new serial no string needs to be in form of aaaxxxxx where aaa<MFG and xxxxx=sequence number>
        If config.service.emulatedpol Then
            DozeMS(200)
            Return True
        End If

        flushcompol()
        ComPol.Write(Chr(27) & "N")
        DozeMS(50)
        success = inputstringcompol(resp, 10)
        ComPol.Write(new_serial.Substring(2)) ' send the name to the sensor
        success = inputstringcompol(resp, 10)
        For i = 0 To 4
            ' The reply is checked for the five characters that follow the first two of
            ' new_serial, at positions 11 to 15. A reply shorter than 16 characters counts as a
            ' mismatch.
            If resp.Length < 16 OrElse resp.Substring(i + 11, 1) <> new_serial.Substring(2 + i, 1) Then success = False
        Next
        ' Also False if the second reply did not arrive, even when the characters match.
        Return success

    End Function

    ''' <summary>
    ''' Same command and pauses as classPol.savenv, but the reply and its success are discarded.
    ''' </summary>
    Public Sub savepolnv()

        Dim success As Boolean
        Dim resp As String = ""

        If config.service.emulatedpol Then
            DozeMS(200)
        Else
            flushcompol()
            DozeMS(50)
            ComPol.Write(Chr(21)) 'save the current settings to non-volatile memory in the sensor 
            DozeMS(50)
            success = inputstringcompol(resp, 10)
        End If

    End Sub

    ''' <summary>
    ''' Sends Chr(27) and "L", then parses the text after "=" in the first reply; a reply such as
    ''' "x=12" gives 12. A reply without "=" or with non-numeric text throws. Two more reads and the
    ''' "N" command follow the same steps as classPol.getledcurrent. Emulated mode returns 100.
    ''' </summary>
    Public Function polgetledcurrent() As Integer
        '*****************************
        'Reads current LED setting
        '*****************************
        Dim responded, verified As Boolean
        Dim ledcurrent As Integer

        Dim resp As String = ""
        Dim answers() As String

        If config.service.emulatedpol Then
            DozeMS(200)
            Return 100
        End If
        DozeMS(400)
        flushcompol()
        ComPol.Write(Chr(27))
        ComPol.Write("L")
        DozeMS(50)
        responded = inputstringcompol(resp, 10)

        answers = resp.Split("=")
        ' Convert.ToInt16 throws for values outside -32768 to 32767.
        ledcurrent = Convert.ToInt16(answers(1))
        responded = inputstringcompol(resp, 10)
        ComPol.Write("N")
        verified = inputstringcompol(resp, 10)

        flushcompol()
        Return ledcurrent

    End Function
    ''' <summary>
    ''' Enters the same "L" exchange, reads two lines, then sends "Y" and the value through
    ''' WriteLine, which adds the port's NewLine (vbCrLf as set in AssignComPort). Being a Byte, the
    ''' value is in the range 0 to 255. All replies are ignored.
    ''' </summary>
    Public Sub polsetledcurrent(ByVal ledcurrent As Byte)
        'works to and including 7, but not to 10 (goes to 7)	
        'something in ReadByteCom that serves 6 is wrong. This routine will not 
        'handle LED values > 7
        '10/01/08 works to and including 18
        Dim success As Boolean
        Dim resp As String = ""

        If config.service.emulatedpol Then
            DozeMS(200)
        Else
            DozeMS(400)
            flushcompol()
            ComPol.Write(Chr(27))
            ComPol.Write("L")
            DozeMS(50)
            success = inputstringcompol(resp, 10)
            success = inputstringcompol(resp, 10)
            ComPol.Write("Y")
            ComPol.WriteLine(ledcurrent.ToString)

            success = inputstringcompol(resp, 10)
            flushcompol()
        End If

    End Sub

    ''' <summary>
    ''' Sends Chr(27) and "p", then "?", and parses the number after "=" in the second reply. It
    ''' throws if that reply lacks "=" or holds a non-number. Emulated mode returns 20000.
    ''' </summary>
    Public Function polgetprobeconst() As Integer
        '*******************************************
        'Checks the type of probe connected to the
        'sensor. No longer used in the main program
        '*******************************************
        Dim responded As Boolean
        Dim resp As String = ""
        Dim words() As String
        Dim probeconst As Integer = 0

        If config.service.emulatedpol Then
            DozeMS(600)
            Return 20000
        End If

        DozeMS(400)
        flushcompol()
        ComPol.Write(Chr(27))
        ComPol.Write("p")
        DozeMS(50)
        responded = inputstringcompol(resp, 10)
        ComPol.Write("?")
        responded = inputstringcompol(resp, 10)
        words = resp.Split("=")
        probeconst = Convert.ToInt16(words(1))
        flushcompol()
        Return probeconst

    End Function

    ''' <summary>
    ''' Sends the constant as decimal text ending in Chr(13) after "s", and reads back the value
    ''' after "=" in the reply. It returns True when that value is not zero: "...=20000" gives True
    ''' and "...=0" gives False. A missing "=" or a non-number throws.
    ''' </summary>
    Public Function polsetprobeconst(ByVal tc As Integer) As Boolean
        '**************************
        'Sets probe constant
        '**************************
        Dim success As Boolean
        Dim resp As String = ""
        Dim words() As String
        Dim probeconst As Integer

        If config.service.emulatedpol Then
            DozeMS(600)
            Return True
        End If

        DozeMS(400)
        flushcompol()
        ComPol.Write(Chr(27))
        ComPol.Write("p")
        DozeMS(50)
        success = inputstringcompol(resp, 10)
        ComPol.Write("s")
        ComPol.Write(tc.ToString + Chr(13))
        success = inputstringcompol(resp, 10)
        words = resp.Split("=")
        probeconst = Convert.ToInt16(words(1))
        success = inputstringcompol(resp, 10)
        flushcompol()
        Return (probeconst <> 0)

    End Function

    ''' <summary>
    ''' Sends Chr(27) and "I", then the line "255"; both replies are read and ignored.
    ''' </summary>
    Public Sub polInitPCB()

        'resets the detector or something - diagnostic mode type of thing
        'doesn't seem to actually do anything with the information it was told
        'simply returns to idle state

        Dim responded As Boolean
        Dim resp As String = ""

        If config.service.emulatedpol Then
            DozeMS(200)
        Else
            DozeMS(400)
            flushcompol()
            ComPol.Write(Chr(27))
            ComPol.Write("I")
            DozeMS(50)
            responded = inputstringcompol(resp, 10)
            ComPol.WriteLine("255")
            responded = inputstringcompol(resp, 10)
        End If

    End Sub

    ''' <summary>
    ''' Writes the serial number first and ignores its result. It then sends "d" and five values in
    ''' a fixed order: current span, factory span, current LED setpoint, factory LED setpoint and
    ''' wavelength constant. Two replies are read after each of the first four and one after the
    ''' last, so the order of values and reads must stay in step with the board. savepolnv then
    ''' stores the settings.
    ''' </summary>
    Public Sub sendpolcalib()

        Dim success As Boolean
        Dim resp As String = ""

        If config.service.emulatedpol Then
            DozeMS(800)
        Else
            sendserialno(instrument.serialno)
            DozeMS(400)
            flushcompol()
            ComPol.Write("d")
            DozeMS(50)
            success = (inputstringcompol(resp, 10))
            ComPol.WriteLine(optics.calib.current.spanconst.ToString)
            success = (inputstringcompol(resp, 10))
            success = (inputstringcompol(resp, 10))
            ComPol.WriteLine(optics.calib.factory.spanconst.ToString)
            success = (inputstringcompol(resp, 10))
            success = (inputstringcompol(resp, 10))
            ComPol.WriteLine(optics.calib.current.vledsp.ToString)
            success = (inputstringcompol(resp, 10))
            success = (inputstringcompol(resp, 10))
            ComPol.WriteLine(optics.calib.factory.vledsp.ToString)
            success = (inputstringcompol(resp, 10))
            success = (inputstringcompol(resp, 10))
            ComPol.WriteLine(optics.calib.wavconst.ToString)
            success = (inputstringcompol(resp, 10))
            savepolnv()
            flushcompol()
        End If

    End Sub

    ''' <summary>
    ''' Relays bytes both ways between port and ComPol on the calling thread, with no sleep between
    ''' passes. The loop ends when the last byte handled in either direction is 2, because indata
    ''' keeps its value from earlier passes.
    ''' </summary>
    Public Sub polbypass(ByRef port As Object)

        Dim indata As Byte 'byte

        Do
            If frmMeasurementDisplay.serialinterface_dataavailable(port) Then
                indata = frmMeasurementDisplay.serialinterface_readbyte(port)
                ComPol.Write(Chr(indata))
            End If
            If ComPol.BytesToRead > 0 Then
                indata = ComPol.ReadByte
                frmMeasurementDisplay.serialinterface_write(port, Chr(indata))
            End If
        Loop Until indata = 2

    End Sub

    'pol.polbufstatus: not empty once the buffer has filled
    Public Enum polbufstatusitems As Byte
        ''' <summary>
        ''' notempty equals stable (3), so it can be compared directly with pol.polbufstatus.
        ''' </summary>
        notempty = classPol.polbufstatuses.stable
    End Enum
    ''' <summary>
    ''' Holds the values parsed from the latest "R" reply and from getinfo, plus the pause, finish
    ''' and status flags that the polling thread and its callers share.
    ''' </summary>
    Public Class classPol
        Public Enum statuses As Byte
            notready = 0
            startingup = 1
            running = 2
            paused = 3
            finished = 4
            errorcomms = 5
        End Enum
        Enum polbufstatuses As Byte
            notset = 0
            blocked = 1
            unstable = 2
            ''' <summary>
            ''' populating is another name for unstable (2); it is not a separate state.
            ''' </summary>
            populating = unstable
            stable = 3
        End Enum
        'consts() index of a scale
        Public Enum enumconst
            ymax = 1
        End Enum
        'method scaleequation
        Public Enum enumscaleequation
            scaleequation2 = 2
            scaleequation104 = 104
            scaleequation109 = 109
            scaleequation110 = 110
        End Enum

        ''' <summary>
        ''' Readings-averaged count from field 5. When it falls or reaches zero, collect treats that
        ''' as a reset of the averaging.
        ''' </summary>
        Public polbuf As Integer
        Public level As Single
        Public cvled As Single
        Public phase As Single
        Public phaseavg As Single
        Public degree As Single
        Public reading As Single
        ''' <summary>
        ''' Upper bound 2 gives three elements; collect copies temps(0) into temps(2).
        ''' </summary>
        Public temps(2) As Single
        Public leveldb As Single
        Public absod As Single
        Public od As Single
        Public odz As Single
        Public motorv As Single
        Public motorfluc As Single
        Public phasefreq As Single
        Public serial As String
        Public version As String
        Public pcb As Integer
        Public mainpcbvers As Integer
        Public detector As Integer
        Public probeconst As Integer
        Public probetype As Integer
        Public probevariant As Integer
        Public vledsp As Single
        Public vledspfc As Single
        Public spancu As Double
        Public spanfc As Double
        Public ledcurrent As Integer
        Public wavconst As Single
        Public running As Boolean
        Public defaultrequested As Boolean
        Public polsetled As Boolean
        ''' <summary>
        ''' Nothing means no polling thread. The thread sets it back to Nothing on exit, so start
        ''' can create a new one.
        ''' </summary>
        Public trdPolarimeter As Threading.Thread
        Public updated As Boolean
        ''' <summary>
        ''' Set by callers; the thread acknowledges it by setting status to paused, which
        ''' clearbuffertimers waits for.
        ''' </summary>
        Public pause As Boolean
        Public forcenew As Boolean = False
        ''' <summary>
        ''' Ends the loop after the current cycle. The half-second padding wait also checks it, so
        ''' exit is not delayed by that wait.
        ''' </summary>
        Public finish As Boolean = False
        Public status As statuses = statuses.notready
        Public zerorequested As Boolean = False
        Public dontcfrpause As Boolean = False
        Public polbufstatus As polbufstatuses = polbufstatuses.notset
        Public polbufperfull As Single = 0
        ''' <summary>
        ''' Starts at Int32.MaxValue, so the first positive count is lower and collect restarts the
        ''' cleared timer.
        ''' </summary>
        Public lastpolbuf As Integer = [Int32].MaxValue
        ''' <summary>
        ''' Time since the last averaging reset. Once it passes config.read.responseinseconds,
        ''' collect reports the buffer as stable.
        ''' </summary>
        Public timerBufferCleared As Stopwatch = New Stopwatch
        ''' <summary>
        ''' Runs only while the cleared timer is at or past the response time, and is stopped and
        ''' reset when it falls below.
        ''' </summary>
        Public timerBufferFull As Stopwatch = New Stopwatch


        ''' <summary>
        ''' Always clears pause, so calling it while the thread already runs just resumes it. A new
        ''' thread is created only when none exists; as a background thread, it does not keep the
        ''' process alive.
        ''' </summary>
        Public Sub start()

            pause = False
            If trdPolarimeter Is Nothing Then
                trdPolarimeter = New Threading.Thread(AddressOf ThreadTaskPolarimeter)
                trdPolarimeter.IsBackground = True
                trdPolarimeter.Start()
            End If

        End Sub
        ''' <summary>
        ''' Each cycle waits out any pause, collects through pol, recalculates the result, handles
        ''' zeroing, pads the cycle to 500 ms and sets updated. The first clearbuffertimers call
        ''' does not wait for a pause, because status is not running when the thread starts.
        ''' </summary>
        Public Sub ThreadTaskPolarimeter()

            Dim success As Boolean
            Dim swatch As New Stopwatch


            clearbuffertimers()
            Do
                ' status is set to paused on every 50 ms pass, so a caller polling for it sees it
                ' within about one pass.
                While pause
                    status = statuses.paused
                    Threading.Thread.Sleep(50)
                End While
                status = statuses.running
                swatch.Reset()
                swatch.Start()
                success = pol.collect
                optics.calcpol( _
                    pol.forcenew, _
                    True, _
                    optics.resultreadtypes.measurement)
                ' In cfr protection with dontcfrpause set, a pause requested during this cycle is
                ' cancelled before the next pause check.
                If pol.pause And globals.users.protectionlevel = classusers.protectionlevels.cfr And dontcfrpause Then
                    pol.pause = False
                End If
                ' The first zero waits for a stable buffer, then zeroes, recalculates as a zero
                ' reading, clears reading and OD, and sets the saved state by protection level.
                ' After that, a zero runs only when requested and optics.result.saved is at least
                ' 2.
                If autozero = AUTOZERODETECT Then
                    If pol.polbufstatus = classPol.polbufstatuses.stable Then
                        optics.result.saved = optics.enumsaved.stabilising
                        optics.zeropol(True)
                        optics.calcpol( _
                            True, _
                            True, _
                            optics.resultreadtypes.zero)
                        If globals.users.protectionlevel = classusers.protectionlevels.cfr Then
                            optics.result.saved = optics.enumsaved.noreading
                        Else
                            optics.result.saved = optics.enumsaved.readingzeroed
                        End If
                        optics.result.reading = 0
                        optics.result.od = 0
                        optics.result.stabstatus = optics.stabstatusvalue(2)
                        autozero = AUTOZERODONE
                        zerorequested = False
                    End If

                ElseIf autozero = AUTOZERODONE And pol.zerorequested And optics.result.saved >= 2 Then
                    optics.result.saved = optics.enumsaved.stabilising
                    optics.zeropol(False)
                    optics.calcpol( _
                        True, _
                        True, _
                        optics.resultreadtypes.zero)
                    optics.result.saved = optics.enumsaved.readingzeroed
                    autozero = AUTOZERODONE
                    zerorequested = False
                End If
                ' Pads the cycle to 500 ms from the start of collect. A cycle that already took
                ' longer does not wait; for example, a 1.2 s collect goes straight on.
                Do Until swatch.Elapsed.TotalMilliseconds >= 500 Or finish
                    Threading.Thread.Sleep(50)
                Loop
                ' Set after every cycle; nothing in this module clears it.
                updated = True
            Loop Until finish

            status = statuses.finished
            trdPolarimeter = Nothing
        End Sub

        ''' <summary>
        ''' In emulated mode it fills values from fakedata(0). Otherwise it asks with "R", strips
        ''' leading control characters and parses 14 comma-separated fields. Either way, the buffer
        ''' timers and polbufstatus are updated from polbuf afterwards.
        ''' </summary>
        Public Function collect() As Boolean

            '*************************************************
            'Used to obtain the current values from sensor
            '*************************************************

            collect = True

            Dim resp As String = ""
            If config.service.emulatedpol Then
                DozeMS(50)
                fakedata(0)
            End If

            If config.service.emulatedpol = False Then

                ' count > 2 allows three attempts, each with a 3-second timeout; the loop stops at
                ' the first reply.
                Dim readsuccess As Boolean = False : Dim count As Integer = 0
                '19/7/7 max no of retries increased from 2 to 3; allows 1/3/5 secs instead of 1/2/3
                Do
                    flushcompol()
                    ComPol.Write("R")
                    collect = inputstringcompol(resp, 3)
                    If collect Then readsuccess = True Else count += 1

                Loop Until readsuccess Or count > 2

            End If

            If collect And Not CBool(config.service.emulatedpol) Then
                ' Removes characters below code 32 from the start of the reply, such as line-end
                ' bytes left from an earlier reply.
                Do While resp.Length > 0 AndAlso Asc(resp.Substring(0, 1)) < 32
                    resp = resp.Substring(1, resp.Length - 1)
                Loop

                Dim fields() As String = resp.Split(",")
                ' Each field goes through implicit string conversion. A missing or non-numeric
                ' field throws and makes collect False, but fields assigned before it keep their
                ' new values.
                Try
                    phaseavg = fields(0)
                    phase = fields(1)
                    phasefreq = fields(2)
                    level = fields(3)
                    cvled = fields(4) ' detector LED voltage
                    polbuf = fields(5) ' number of readings averaged
                    leveldb = fields(6)
                    absod = fields(7)
                    odz = fields(8)
                    od = fields(9)
                    motorfluc = fields(10)
                    motorv = fields(11)
                    temps(0) = fields(12)
                    temps(1) = fields(13)
                    temps(2) = temps(0)
                Catch exc As Exception
                    collect = False
                End Try

            End If


            'hold for autozero calib, 13/1/8
            If polbuf = 0 Then 'buffer cleared
                ' A zero count stops and clears the timer, so the status becomes blocked. Below
                ' cfr protection, the result is also marked as having no reading.
                timerBufferCleared.Stop()
                timerBufferCleared.Reset()
                If globals.users.protectionlevel < classusers.protectionlevels.cfr Then optics.result.saved = optics.enumsaved.noreading
            ElseIf lastpolbuf = 0 And polbuf > 0 Then 'buffer reset
                timerBufferCleared.Reset()
                timerBufferCleared.Start()
                If globals.users.protectionlevel < classusers.protectionlevels.cfr Then optics.result.saved = optics.enumsaved.noreading
            ElseIf lastpolbuf > polbuf Then 'buffer reset
                timerBufferCleared.Reset()
                timerBufferCleared.Start()
                If globals.users.protectionlevel < classusers.protectionlevels.cfr Then optics.result.saved = optics.enumsaved.noreading
            End If
            ' Starts the full timer when the cleared timer reaches the response time, and stops it
            ' when the cleared timer is below it.
            If timerBufferCleared.Elapsed.TotalSeconds >= globals.config.read.responseinseconds _
            And timerBufferFull.IsRunning = False Then
                timerBufferFull.Reset()
                timerBufferFull.Start()
            ElseIf timerBufferCleared.Elapsed.TotalSeconds < globals.config.read.responseinseconds _
            And timerBufferFull.IsRunning Then
                timerBufferFull.Stop()
                timerBufferFull.Reset()
            End If
            lastpolbuf = polbuf
            ' For example, with a 20 s response time and 5 s elapsed, the status is unstable at 25
            ' percent. Just past 20 s it becomes stable at 100 percent; when the timer is stopped,
            ' it is blocked at 0 percent.
            If timerBufferCleared.Elapsed.TotalSeconds > globals.config.read.responseinseconds Then
                polbufstatus = classPol.polbufstatuses.stable
                polbufperfull = 100
            Else
                If Not timerBufferCleared.IsRunning Then
                    polbufstatus = classPol.polbufstatuses.blocked
                    polbufperfull = 0
                Else
                    polbufstatus = classPol.polbufstatuses.unstable
                    polbufperfull = timerBufferCleared.Elapsed.TotalSeconds / globals.config.read.responseinseconds * 100
                    If polbufperfull > 100 Then polbufperfull = 100
                End If
            End If


        End Function
        ''' <summary>
        ''' Sends "Z". The result shows only whether a reply arrived; its text is not checked, and
        ''' no flush follows.
        ''' </summary>
        Public Function lowlevelzero() As Boolean

            Dim responded As Boolean
            Dim resp As String = ""

            If config.service.emulatedpol Then
                DozeMS(200)
                Return True
            End If

            flushcompol()
            ComPol.Write("Z")
            DozeMS(50)
            responded = inputstringcompol(resp, 10)
            DozeMS(50)
            Return responded

        End Function
        ''' <summary>
        ''' Sends Chr(27) and "Z", then flushes any further bytes after the first reply.
        ''' </summary>
        Public Function highlevelzero() As Boolean

            Dim responded As Boolean
            Dim resp As String = ""

            If config.service.emulatedpol Then
                DozeMS(400)
                Return True
            End If

            flushcompol()

            ComPol.Write(Chr(27) & "Z")
            DozeMS(50)
            responded = inputstringcompol(resp, 10)
            DozeMS(50)
            flushcompol()
            Return responded
        End Function

        ''' <summary>
        ''' Sends "I" and reads 14 lines, taking the text after the first comma on each; the fifth
        ''' line is read and skipped. A line without a comma throws, since nothing here catches it.
        ''' The result is only whether the last line arrived.
        ''' </summary>
        Public Function getinfo() As Boolean
            '*********************************************
            'Routines such as finalising calibration require
            'some information from the sensor
            '*********************************************

            Dim responded As Boolean
            Dim resp As String = ""
            Dim fields() As String

            If config.service.emulatedpol Then
                DozeMS(100)
                fakedata(1)
                Return True
            End If

            flushcompol()


            ComPol.Write("I") 'ask for serial no
            DozeMS(50)
            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            serial = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            version = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            pcb = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            mainpcbvers = fields(1)

            responded = inputstringcompol(resp, 10)
            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            detector = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            probeconst = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            probetype = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            probevariant = fields(1)

            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            spancu = fields(1)
            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            spanfc = fields(1)
            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            vledsp = fields(1)
            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            vledspfc = fields(1)
            responded = inputstringcompol(resp, 10)
            fields = resp.Split(",")
            wavconst = fields(1)
            Return responded

        End Function
        ''' <summary>
        ''' Same command as savepolnv but returns whether a reply arrived.
        ''' </summary>
        Public Function savenv() As Boolean

            Dim success As Boolean
            Dim resp As String = ""

            If config.service.emulatedpol Then
                DozeMS(100)
                Return True
            End If

            flushcompol()
            DozeMS(50)
            ComPol.Write(Chr(21))
            DozeMS(50)
            success = inputstringcompol(resp, 10)

            Return success

        End Function
        ''' <summary>
        ''' After the real exchange it always returns True, whatever the replies. In emulated mode
        ''' ledcurrent is left unchanged. A reply without "=" throws.
        ''' </summary>
        Public Function getledcurrent(ByRef ledcurrent As Integer) As Boolean

            '*********************************
            'Used when calibrating the sensor
            '*********************************

            Dim responded As Boolean
            Dim resp As String = ""
            Dim answer() As String

            If config.service.emulatedpol Then
                DozeMS(600)
                Return True
            End If


            DozeMS(400) 'forced in 29/7/10
            flushcompol()
            ComPol.Write(Chr(27) & "L")
            DozeMS(50)
            responded = inputstringcompol(resp, 10)
            answer = resp.Split("=")

            ledcurrent = CInt(answer(1)) ' parse the current ledcurrent value
            responded = inputstringcompol(resp, 10) 'gets the cr-lf which was not read along with the led current value
            ComPol.Write("N") 'returns the polarimeter to normal running
            responded = inputstringcompol(resp, 10) 'gets the "O.K"
            flushcompol()
            Return True

        End Function
        ''' <summary>
        ''' If the thread is running, this asks it to pause and waits for paused before clearing,
        ''' then resumes it only if this call paused it. It must not be called from the polling
        ''' thread while status is running, since the wait would never end.
        ''' </summary>
        Public Sub clearbuffertimers()

            Dim restart As Boolean = False

            '24.9.10 this method previously had __no__ pausing but it really nust pause before changing the buffer
            If pol.status = statuses.running Then
                restart = True
                pol.pause = True
                Do Until pol.status = statuses.paused
                    Threading.Thread.Sleep(50)
                Loop
            End If
            pol.polbufperfull = 0
            pol.polbufstatus = classPol.polbufstatuses.notset

            ' In standard stability mode, levels below cfr get noreading; cfr and every other mode
            ' get stabilising.
            If methods.selectedmethod.stability.mode = enummethodstabmode.standard Then
                If globals.users.protectionlevel < classusers.protectionlevels.cfr Then optics.result.saved = optics.enumsaved.noreading Else optics.result.saved = optics.enumsaved.stabilising 'was stabilising, 7/4/7 "cleardata" use in PowerON should start fresh like powerup
            Else
                optics.result.saved = optics.enumsaved.stabilising
            End If
            pol.timerBufferCleared.Reset()
            pol.timerBufferCleared.Start()
            pol.timerBufferFull.Reset()

            ' Also restarts the temperature controller's in-tolerance timing, so stability is
            ' measured afresh.
            tec.teccontrol.timerInStabTol.Reset()

            If restart Then pol.pause = False

        End Sub

        ''' <summary>
        ''' Mode 0 stands in for one "R" reply; mode 1 stands in for the getinfo values.
        ''' </summary>
        Private Sub fakedata(ByVal mode As Integer)
            If mode = 0 Then

                ' Rnd() is in [0, 1), so each call moves phaseavg by less than 0.0005 either way.
                phaseavg = phaseavg + 0.001 * (Rnd() - 0.5)
                phase = 0
                phasefreq = 20
                level = 20
                cvled = 2.3
                ' Raises the count by one per call, up to optics.Av. Starting from 0, the first
                ' call gives 1, which collect sees as a reset and uses to start the cleared timer.
                polbuf = polbuf + 1
                If polbuf > optics.Av Then polbuf = optics.Av
                leveldb = 0
                absod = 1
                odz = 0.1
                od = 0.1
                motorfluc = 0
                motorv = 0
                temps(0) = 20 + 0.02 * (Rnd() - 0.5)
                temps(1) = 20
                temps(2) = 20

            ElseIf mode = 1 Then
                serial = instrument.serialno
                version = ""
                pcb = 0
                mainpcbvers = 0
                status = statuses.finished
                detector = 0
                probeconst = 0
                probetype = 0
                probevariant = 0

                spancu = 1
                spanfc = 1
                vledsp = 2.3
                vledspfc = 2.3

                wavconst = 1

            End If

        End Sub
    End Class

End Module
