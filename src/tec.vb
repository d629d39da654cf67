Imports System.IO.Ports
Imports System.Threading
Imports System.Threading.Thread
Public Module tec
    ''' <summary>
    ''' Link to the controller at 19200 baud, 8 data bits, no parity and one stop bit.
    ''' classteccontrol.setup opens it with 1 s read and write timeouts, and every SendTECCommand
    ''' exchange goes through it.
    ''' </summary>
    Public ComPortTEC As New SerialPort("COM1", 19200, Parity.None, 8, StopBits.One)
    ''' <summary>
    ''' Last raw 81-character data block reply, stored by ReWrTECDataBlock only when the reply text
    ''' is not empty.
    ''' </summary>
    Public tecdatablockrxraw As String

    ''' <summary>
    ''' The 'Z' command string that produced tecdatablockrxraw, stored at the same moment.
    ''' </summary>
    Public tecdatablocktxraw As String

    ''' <summary>
    ''' Parsed result of the latest data block exchange; collectdata converts its temperatures to
    ''' degrees C.
    ''' </summary>
    Public tecdatablockrx As New classtecdatablockrx
    ''' <summary>
    ''' Values sent in each data block exchange: aimtemp, copied from peltier.taim by collectdata,
    ''' and fanpower, ramped by managefans.
    ''' </summary>
    Public tecdatablocktx As New classtecdatablocktx

    ''' <summary>
    ''' Selects how presserposition reads Presser_Status: PRESSERSWITCHTYPE_OLD uses it as is, _NEW
    ''' inverts it, and any other value always reads as down.
    ''' </summary>
    Public presserswitchtype As Byte = 1

    Public PsuTyp As Byte = PsuTypDefault
    ''' <summary>
    ''' Stays at this placeholder until a version read gets a 'Y' reply, because SendTECCommand
    ''' overwrites its reply string only on 'Y'.
    ''' </summary>
    Public PsuVer As String = "??-???-00-00"


    ''' <summary>
    ''' Active correction gains used by managepeltier. peltierrange overwrites these five values
    ''' from set A, B or C on every control pass, and managepeltier may override them for a single
    ''' pass.
    ''' </summary>
    Public diffToSet As Single = 0.75

    Public diffFromSet As Single = 0.75
    Public slopeToSet As Single = 3
    Public slopeFromSet As Single = 3
    Public slopeqty As Integer = 20
    Public fanstatus As Byte
    Public TECStatusErr, TECStatusReset As Integer
    Public TECtemperr As Integer
    Public TECerrstr As String



    ''' <summary>
    ''' Set A, which peltierrange selects when the method tube length is 200.
    ''' </summary>
    Public setA_diffToSet As Single = 0.5
    Public setA_diffFromSet As Single = 0.5
    Public setA_slopeToSet As Single = 3
    Public setA_slopeFromSet As Single = 3
    Public setA_slopeqty As Integer = 20


    ''' <summary>
    ''' Set B, for a tube length of 100.
    ''' </summary>
    Public setB_diffToSet As Single = 0.5
    Public setB_diffFromSet As Single = 0.5
    Public setB_slopeToSet As Single = 2
    Public setB_slopeFromSet As Single = 2
    Public setB_slopeqty As Integer = 20

    ''' <summary>
    ''' Set C, for any other tube length.
    ''' </summary>
    Public setC_diffToSet As Single = 0.5
    Public setC_diffFromSet As Single = 0.5
    Public setC_slopeToSet As Single = 0.5
    Public setC_slopeFromSet As Single = 0.5
    Public setC_slopeqty As Integer = 15

    Public peltierrangemin As Single
    Public peltierrangemax As Single
    ''' <summary>
    ''' Fan switching threshold for fan modes 0 and 4 in managepeltier. It becomes 2 after a large
    ''' gap between tempdegc(1) and the setpoint turns the fan on, and 4 otherwise, which gives
    ''' hysteresis. peltierinitset resets it to 0.
    ''' </summary>
    Public systemdifftol As Single
    Public amtndtol As Single
    Public fixedrefnoise As Single

    Public peltiercontroloffset As Byte
    ''' <summary>
    ''' Set to 0 on a setpoint change. managepeltier sets it to 1 once the prism has settled, and
    ''' from then on it skips the three-sample PCONT steadiness check.
    ''' </summary>
    Public peltiercontrol As Byte

    'should stop the part from colouring too early, medium will balance between the 2
    'set during the setting of tec
    Public thotlimit As Single
    ''' <summary>
    ''' Hot-side limit offset sent to the controller with the 'W' command. collectdata resends it
    ''' whenever it differs from the last value acknowledged. peltierinitset and managepeltier set
    ''' it to 15, 16 or 80.
    ''' </summary>
    Public thotlimitoffset As Single = 15
    ''' <summary>
    ''' Copy of the last value passed to SendTECTHot, stored whether or not the send succeeded.
    ''' </summary>
    Public hotlimitoffset As Single

    ''' <summary>
    ''' Fan demand computed by managepeltier before hysteresis; managefans copies it straight to the
    ''' output in fan mode 4.
    ''' </summary>
    Public peltierfanrawspeed As Integer
    ''' <summary>
    ''' Target that managefans ramps toward in fan modes 1, 2 and 3; it is also written to the logs.
    ''' </summary>
    Public peltierfanmaxspeed As Integer

    ''' <summary>
    ''' PID terms that setup reads from controller memory at 224, 232 and 240, and rewrites there
    ''' unless they read as 75, 0.1 and 0.5.
    ''' </summary>
    Public tecP As Single
    Public tecI As Single
    Public tecD As Single
    ''' <summary>
    ''' Device handle filled by the D2XX open in IniPeltierPsu and used by TEC_Send_Command_FTDI.
    ''' </summary>
    Public ftHandle_ComPortTEC As Integer
    ''' <summary>
    ''' Set to 1 when the last data block reported presser character 'O', otherwise 0;
    ''' presserposition interprets it.
    ''' </summary>
    Public Presser_Status As Integer

    ''' <summary>
    ''' Slot numbers in the tempdegc, temprt and tempdegcunscaled arrays. collectdata fills slots 0,
    ''' 1, 5, 6, 2 and 3 from raw block temperatures 0 to 5, then copies slot 0 into slot 4
    ''' (TPCOMBIN).
    ''' </summary>
    Public Const TPPRISM As Byte = 0
    Public Const TPEXTAMB As Byte = 1
    Public Const TPSPARE1 As Byte = 2
    Public Const TPSPARE2 As Byte = 3
    Public Const TPCOMBIN As Byte = 4
    Public Const TPPCONT As Byte = 5
    Public Const TPPHOT As Byte = 6
    Public Const TPTAIM As Byte = 7
    'used for future


    Public Const PRESSERUP As Boolean = False
    Public Const PRESSERDOWN As Boolean = True

    Public Const NOBOOST As Byte = 0
    Public Const ALLOWBOOST As Byte = 1

    Public Const PELTIERRANGES As Byte = 7
    Public Const LOOPCOARSE As Byte = 0
    Public Const LOOPFINE As Byte = 1
    Public Const LOOPEXTRA As Byte = 2

    ''' <summary>
    ''' Offsets added to tempdegc(1) to form the hot-side limit: 15 when cooling and 80 when
    ''' heating.
    ''' </summary>
    Public Const PELTTHOTCOOL As Single = 15
    Public Const PELTTHOTHEAT As Single = 80
    Public Const PELTTCONTSTABQTY As Byte = 0

    ''' <summary>
    ''' FANTOL divides the hot-side temperature gap in the proportional fan formula and is the base
    ''' margin for on/off fan switching. FANOFFHYSOFFSET lowers that margin by 2 once the fan is on.
    ''' </summary>
    Public Const FANTOL As Single = 5
    Public Const FANOFFHYSOFFSET As Single = -2
    Public Const FANTHOTREDUCTION As Single = 10

    ''' <summary>
    ''' Indexes into classtecdatablockrx.volt.
    ''' </summary>
    Public Const TEC_VOLT_VOUT As Byte = 0
    Public Const TEC_VOLT_VOUTMON As Byte = 1

    Public Const TEC_REF_RES1 As Byte = 0
    Public Const TEC_REF_RES2 As Byte = 1

    Public Const TEC_PROBE_PRISM As Byte = 0        'prism Temp Sensor
    Public Const TEC_PROBE_EXTAMB As Byte = 1       'Amb
    Public Const TEC_PROBE_TCONT As Byte = 2        'Contoler temp
    Public Const TEC_PROBE_THOT As Byte = 3         'Hot temp
    Public Const TEC_PROBE_SPARE1 As Byte = 4
    Public Const TEC_PROBE_SPARE2 As Byte = 5

    Private Const PsuTypDefault As Byte = 2



    Public Const PRESSERSWITCHTYPE_OLD As Byte = 0
    Public Const PRESSERSWITCHTYPE_NEW As Byte = 1
    Public Const PRESSERSWITCHTYPE_DOWN As Byte = 2


    Public Function Peltier_Output(Status As Integer) As Integer
        Dim retval As Integer
        Return retval

    End Function

    Public Function TEC_Reset() As Integer
        Dim retval As Integer
        Return retval
    End Function


    ''' <summary>
    ''' Sends the one-letter 'A' command; the reply payload is discarded and only the status
    ''' character is returned.
    ''' </summary>
    Function SendTECReset() As Char
        Dim rb As String = ""
        SendTECReset = SendTECCommand("A", rb, 0)
    End Function

    Function ReadTECTestStream(ByVal stream As Char) As Char
        Dim rb As String = ""

        ReadTECTestStream = SendTECCommand("B" & stream, rb, 0)

    End Function

    ''' <summary>
    ''' Sends 'C' with a two-digit channel, so channel 3 gives "C03", and returns only the status
    ''' character.
    ''' </summary>
    Function ReadTECADCChannel(ByVal channel As Byte, ByRef data As Long, ByRef updated As Byte) As Char
        Dim rb As String = ""
        ReadTECADCChannel = SendTECCommand("C" & channel.ToString("00"), rb, 7)

    End Function

    ''' <summary>
    ''' 'D' command: the channel as two digits followed by the value's decimal text, so channel 3
    ''' and value 512 give "D03512".
    ''' </summary>
    Function SendTECADCChannel(ByVal channel As Byte, ByVal data As Long) As Char
        Dim rb As String = ""
        SendTECADCChannel = SendTECCommand("D" & channel.ToString("00") & data.ToString, rb, 7)
    End Function

    ''' <summary>
    ''' Sends 'G' with one digit. On 'Y' the first reply character becomes the updated flag, the
    ''' second character is skipped, and the rest is parsed as the temperature. On any other status
    ''' both outputs keep their values.
    ''' </summary>
    Function ReadTECTempSensorT(ByVal sensor As Byte, ByRef temp As Single, ByRef updated As Char) As Char
        Dim rb As String = ""
        Dim retval As Char

        retval = SendTECCommand("G" & sensor.ToString("0"), rb, 9)
        If retval = "Y" Then
            updated = CChar(rb.Substring(0, 1))
            temp = CSng(Convert.ToDouble(rb.Substring(2)))
        End If
        ReadTECTempSensorT = retval
    End Function


    ''' <summary>
    ''' reply starts as the caller's current value. When the status is not 'Y', SendTECCommand
    ''' leaves it untouched and CByte converts it back to the same number. On 'Y' the payload must
    ''' be a number from 0 to 255, or CByte throws.
    ''' </summary>
    Function ReadTECPCBTemp(ByRef pcbtemp As Byte) As Char
        Dim command As String = "K", reply As String = CStr(pcbtemp), retval As Char

        retval = SendTECCommand(command, reply, 4)

        pcbtemp = CByte(reply)
        ReadTECPCBTemp = retval
    End Function

    ''' <summary>
    ''' Fixed peltier power: 'N' plus a signed value padded to three integer and three decimal
    ''' digits, so 50 gives "N+050.000" and -2.5 gives "N-002.500". The collector sends this with 0
    ''' when control turns off.
    ''' </summary>
    Function SendTECPeltPowerFixed(ByRef power As Single) As Char
        Dim rb As String = ""
        SendTECPeltPowerFixed = SendTECCommand("N" & power.ToString("+000.000;-000.000"), rb, 0)
    End Function

    ''' <summary>
    ''' Sent when the collector sees teccontrol turn on, when calcstatus recovers from an error
    ''' stop, and at the end of a test run.
    ''' </summary>
    Function SendTECPeltPowerAuto() As Char
        Dim rb As String = ""
        SendTECPeltPowerAuto = SendTECCommand("P", rb, 0)
    End Function

    ''' <summary>
    ''' Reads count bytes from controller memory as hex text; address 224 and count 8 give
    ''' "S00E0,08". A payload one character longer than count*2 loses its first character, so data
    ''' holds two hex digits per byte. On a non-'Y' status data keeps its value.
    ''' </summary>
    Function ReadTECNVMemory(ByVal address As Integer, ByVal count As Byte, ByRef data As String) As Char
        Dim rb As String = "", retval As Char
        Dim command As String

        command = "S" & address.ToString("X4") & "," & count.ToString("X2")

        retval = SendTECCommand(command, rb, count * 2)

        If retval = "Y" Then
            If rb.Length = count * 2 + 1 Then
                rb = rb.Substring(1)
            End If
            data = rb
        End If
        ReadTECNVMemory = retval

    End Function

    ''' <summary>
    ''' Writes the first count characters of data as two hex digits each after
    ''' "T&lt;address&gt;,&lt;count&gt;,", so 8 characters at 224 give "T00E0,08," plus 16 hex
    ''' digits. data must hold at least count characters. On 'Y' data is replaced with the reply
    ''' payload.
    ''' </summary>
    Function SendTECNVMemory(ByVal address As Integer, ByVal count As Byte, ByRef data As String) As Char
        Dim rb As String = "", retval As Char
        Dim command As String
        Dim i As Integer

        command = "T" & address.ToString("X4") & "," & count.ToString("X2") & ","

        For i = 0 To count - 1
            ' Asc reads only the first character of the remaining substring, so each pass encodes
            ' character i.
            command = command & (Asc(data.Substring(i))).ToString("X2")
        Next

        retval = SendTECCommand(command, rb, count * 2 + 9)

        If retval = "Y" Then
            data = rb

        End If
        SendTECNVMemory = retval

    End Function


    ''' <summary>
    ''' version is passed straight through as the reply string, so it changes only on a 'Y' reply.
    ''' setup and IniPeltierPsu use this call both to fill PsuVer and to check that the controller
    ''' answers.
    ''' </summary>
    Function ReadTECVersion(ByRef version As String) As Char


        ReadTECVersion = SendTECCommand("X", version, 12)

    End Function

    ''' <summary>
    ''' The 'Q' reply is decimal text such as "075", which converts to 75. power is unchanged on any
    ''' other status.
    ''' </summary>
    Function ReadTECFanSetPoint(ByRef power As Byte) As Char
        Dim rb As String = "", retval As Char

        retval = SendTECCommand("Q", rb, 3)
        If retval = "Y" Then
            power = Convert.ToByte(rb)
        End If
        ReadTECFanSetPoint = retval

    End Function

    ''' <summary>
    ''' 'R' plus three digits, so 5 gives "R005"; the value is not clamped here.
    ''' </summary>
    Function SendTECFanPower(ByVal power As Byte) As Char
        Dim rb As String = ""

        SendTECFanPower = SendTECCommand("R" & power.ToString("D3"), rb, 0)
    End Function

    ''' <summary>
    ''' presserstate receives the reply payload only on a 'Y' status.
    ''' </summary>
    Function ReadTECPresser(ByRef presserstate As String) As Char
        Dim rb As String = ""

        ReadTECPresser = SendTECCommand("U", presserstate, 1)
    End Function

    ''' <summary>
    ''' Stores THot in hotlimitoffset before sending. An offset of 15 goes out as "W+015.000".
    ''' </summary>
    Function SendTECTHot(ByVal THot As Single) As Char
        Dim rb As String = ""
        hotlimitoffset = THot
        Dim command As String = "W" & THot.ToString("+000.000;-0.000.000")
        SendTECTHot = SendTECCommand(command, rb, 0)
        Return SendTECTHot
    End Function

    Function ReadTECLastError(ByRef lasterror As Byte) As Char
        Dim rb As String = ""

        ReadTECLastError = SendTECCommand("?", rb, 2)

    End Function

    ''' <summary>
    ''' Drains stray input by polling every 10 ms and discarding whatever has arrived. Each arrival
    ''' restarts the 250 ms window, so the method returns only after 250 ms with nothing received.
    ''' Exceptions from discarding are ignored and 'O' is always returned. collectdata calls it
    ''' after a failed exchange so that old bytes do not mix into the next reply.
    ''' </summary>
    Function TECFlushData() As Char
        Dim timer1 As New Stopwatch

        timer1.Start()
        Do
            System.Threading.Thread.Sleep(10)
            If ComPortTEC.BytesToRead > 0 Then
                Try
                    ComPortTEC.DiscardInBuffer()
                    timer1.Reset()
                    timer1.Start()

                Catch ex As Exception

                End Try
            End If
        Loop While timer1.ElapsedMilliseconds <= 250
        Return "O"c
    End Function

    ''' <summary>
    ''' The once-per-second exchange: sends the aim temperature and fan power, then parses the
    ''' fixed-layout 81-character reply into rxdata. A parse exception part way through is
    ''' swallowed. rxdata then keeps the fields already set, and 'Y' is still returned.
    ''' </summary>
    Public Function ReWrTECDataBlock(ByVal txdata As classtecdatablocktx, ByRef rxdata As classtecdatablockrx) As Char
        Dim rb As String = "", retval As Char
        Dim command As String
        Dim temp As String
        Dim i As Byte

        ' Clamps the aim to 0..100. txdata is a reference, so the caller's object changes too; 120
        ' becomes 100.
        If txdata.aimtemp < 0 Then
            txdata.aimtemp = 0
        ElseIf txdata.aimtemp > 100 Then
            txdata.aimtemp = 100
        End If

        ' For example, aim 37.5 and fan 100 give "Z+037.500,100".
        command = "Z" & txdata.aimtemp.ToString("+000.000;-000.000") & "," & txdata.fanpower.ToString("D3")
        retval = SendTECCommand(command, rb, 81)
        ' rb stays empty unless the status was 'Y' with a payload, so every other outcome is
        ' returned as 'E'.
        If rb <> "" Then
            tecdatablockrxraw = rb
            tecdatablocktxraw = command
        Else
            retval = "E"c
        End If

        ' Reply layout by character position: error number at 0-1; six temperatures of 8
        ' characters starting at 4, 14, 24, 34, 44 and 54; PCB temperature at 63-66; two voltages
        ' of 5 characters at 68 and 74; presser character at 80.
        If retval = "Y" Then                   'temp sensor prism
            Try
                rxdata.errorno = Convert.ToByte(rb.Substring(0, 2))

                For i = 0 To 5
                    temp = rb.Substring(4 + (i * 10), 8)
                    rxdata.temp(i) = Convert.ToSingle(temp)
                Next
                rxdata.pcbtemp = Convert.ToByte(rb.Substring(63, 4))
                For i = 0 To 1            'voltages
                    temp = rb.Substring(68 + (i * 6), 5)
                    rxdata.volt(i) = Convert.ToSingle(temp)
                Next
                rxdata.presser = CChar(rb.Substring(80, 1))
            Catch

            End Try
        End If
        Return retval


    End Function


    ''' <summary>
    ''' Frames a command on the serial port, waits for the first reply byte, then reads until a zero
    ''' byte. Reply(0) gets the first byte (the status character), Reply(1) the byte just before the
    ''' terminator, Reply(2) the payload length, and RXBuffer the bytes in between. It returns
    ''' CInt(Success): -1 when a reply began, 0 when none did.
    ''' </summary>
    Public Function TEC_Send_Command_RS232(ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte, ByVal Reply() As Byte) As Integer
        Dim ByteNo As Integer
        Dim TXCommand() As Byte
        Dim TXByte() As Byte = New Byte(0) {0}
        Dim Count As Integer
        Dim Success As Boolean
        Dim BytesToGet As Integer
        Dim RXbuff() As Byte
        TXCommand = TXByte

        ' The command goes out between two leading zero bytes and one trailing zero byte; the
        ' reply is read up to its own zero byte.
        ComPortTEC.Write(TXCommand, 0, 1)
        ComPortTEC.Write(TXCommand, 0, 1)

        'Write the command
        ComPortTEC.Write(TECCommand, 0, LengthOfCommand)
        'write last character
        ComPortTEC.Write(TXCommand, 0, 1)

        'wait for a reply
        Success = globals.comportwaitforbyte(ComPortTEC)
        If Success Then
            Count = -1
            ReDim RXbuff(1024)
            Do
                Count += 1
                Try
                    ' A read failure or timeout is stored as 0, which ends the loop as if a
                    ' terminator had arrived.
                    RXbuff(Count) = CByte(ComPortTEC.ReadByte)

                Catch ex As Exception
                    RXbuff(Count) = 0
                End Try
                'Look for a zero end
            Loop While (RXbuff(Count) <> 0)
            ' Count is the terminator's index, so BytesToGet includes the terminator. For example,
            ' 'Y', '4', '2', check, 0 gives Count 4, BytesToGet 5, payload length 2 and RXBuffer
            ' "42".
            BytesToGet = Count + 1

            ' Status plus one more byte only, so there is no payload. With fewer bytes, Reply is
            ' left as passed in, and a zeroed array reads as status 0.
            If Count = 2 Then 'Only the 2 control bytes are there
                Reply(0) = RXbuff(0)
                Reply(1) = RXbuff(1)
                Reply(2) = 0
            ElseIf Count > 2 Then

                Reply(0) = RXbuff(0)
                Reply(1) = RXbuff(BytesToGet - 2)
                Reply(2) = CByte(BytesToGet - 3)

                For ByteNo = 0 To BytesToGet - 4
                    RXBuffer(ByteNo) = RXbuff(1 + ByteNo)
                Next
            End If
        End If
        TEC_Send_Command_RS232 = CInt(Success)
    End Function
    'This is just a hack attempt to get this working, a better solution would be to make the
    'ftdi driver act just like the Serial driver but for the moment a lot less work to get
    'the TEC working just by making a FTDI interface just for the tec commands
    Public Function TEC_Send_Command_FTDI(ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte, ByVal Reply() As Byte) As Integer
        ' D2XX version of the exchange. It purges both buffers and writes the whole TECCommand
        ' array plus a closing zero. It then waits up to 1 s for the first byte and up to 1 s
        ' between later bytes, reading one byte at a time until a zero. Success is set only when
        ' the very first byte is the zero, and in that case the outer loop repeats the whole
        ' exchange. Reply and RXBuffer are filled as in the serial version, and the last D2XX
        ' status is returned.
        Dim ByteNo As Integer
        Dim TXCommand() As Byte
        Dim TXByte() As Byte = New Byte(0) {0}
        Dim RXByte() As Byte
        Dim Count As Integer
        Dim Success As Boolean
        Dim RXbuff() As Byte
        Dim ftStatus As D2XX_mod.FT_STATUS
        Dim RXBytes As Integer
        Dim TXBytes As Integer
        Dim EventStatus As Integer
        Dim watchdog As Stopwatch
        Dim BytesWritten As Integer


        TXCommand = TXByte
        BytesWritten = 0
        watchdog = New Stopwatch

        Do
            Success = False
            ftStatus = D2XX_mod.FT_Purge(ftHandle_ComPortTEC, D2XX_mod.FT_PURGE_.FT_PURGE_RX Or D2XX_mod.FT_PURGE_.FT_PURGE_TX)

            ftStatus = D2XX_mod.FT_WriteStream(ftHandle_ComPortTEC, TECCommand, TECCommand.Length, BytesWritten)
            'write last byte
            ftStatus = D2XX_mod.FT_WriteStream(ftHandle_ComPortTEC, TXCommand, TXCommand.Length, BytesWritten)

            'wait for a reply
            ReDim RXbuff(1024)
            RXBytes = 0
            TXBytes = 0
            EventStatus = 0

            watchdog.Reset()
            watchdog.Start()
            ' Busy-polls the queue status, without sleeping, until data arrives or 1 s passes.
            Do
                ftStatus = D2XX_mod.FT_GetStatus(ftHandle_ComPortTEC, RXBytes, TXBytes, EventStatus)
            Loop Until (RXBytes > 0 Or watchdog.ElapsedMilliseconds > 1000)
            If RXBytes > 0 Then
                Count = 0
                RXByte = New Byte(0) {0}
                Dim Bytesresult As Integer

                'Empty the Tec Buffer byte by byte
                Bytesresult = 0
                Do
                    ftStatus = D2XX_mod.FT_Read(ftHandle_ComPortTEC, RXByte, 1, Bytesresult)
                    RXbuff(Count) = RXByte(0)
                    Count += 1
                    If (RXByte(0) <> 0) Then
                        watchdog.Reset()
                        watchdog.Start()
                        Do
                            'check response again
                            ftStatus = D2XX_mod.FT_GetStatus(ftHandle_ComPortTEC, RXBytes, TXBytes, EventStatus)
                        Loop Until (RXBytes > 0 Or watchdog.ElapsedMilliseconds > 1000)
                        ' No further byte arrived within 1 s, so a zero is substituted to end the
                        ' read and the status becomes FT_OTHER_ERROR.
                        If RXBytes = 0 Then
                            RXByte(0) = 0
                            ftStatus = D2XX_mod.FT_STATUS.FT_OTHER_ERROR
                        End If
                    Else
                        If Count = 1 Then
                            Success = True
                        End If
                    End If
                Loop Until (RXByte(0) = 0)


                Dim dodgystring As String = ""
                Bytesresult = Count
                ' Count here already includes the terminator, matching BytesToGet in the serial
                ' version.
                If Count > 2 Then
                    Reply(0) = RXbuff(0)
                    Reply(1) = RXbuff(Bytesresult - 2)
                    Reply(2) = CByte(Bytesresult - 3)

                    For ByteNo = 0 To Bytesresult - 4
                        RXBuffer(ByteNo) = RXbuff(1 + ByteNo)
                    Next
                End If
            Else
                Success = False
                ftStatus = D2XX_mod.FT_STATUS.FT_OTHER_ERROR

            End If

        Loop Until Not Success

        TEC_Send_Command_FTDI = ftStatus
    End Function
    ''' <summary>
    ''' Sends wb with its check byte through the serial framing and returns the reply's first byte
    ''' as a character. On 'Y', rb is rebuilt from exactly Reply(2) payload bytes. Otherwise rb is
    ''' left as the caller passed it, which ReadTECPCBTemp and the version and memory readers rely
    ''' on to keep earlier values.
    ''' </summary>
    Public Function SendTECCommand(ByVal wb As String, ByRef rb As String, ByVal rnb As Integer) As Char
        'leave string blank unless you need to get something back in which case set rb to number bytes expected
        Dim i As Integer, successful As Integer
        Dim WrByte(100) As Byte, RDByte(100) As Byte, e(2) As Byte
        Dim rby As Short, retval As Char

        rby = 0
        ' WrByte is replaced by the array from CRC08, so the length is its upper bound plus one:
        ' the message bytes plus the check byte.
        WrByte = CRC08(wb)
        successful = UBound(WrByte) + 1

        successful = TEC_Send_Command_RS232(CShort(successful), WrByte, CShort(rnb), RDByte, e)
        ' With no reply, e stays all zero, so retval is Chr(0) and no caller treats it as success.
        retval = Chr(e(0))

        If retval = "Y" Then
            rb = ""
            For i = 0 To e(2) - 1
                rb = rb & Chr(RDByte(i))
            Next i

        End If

        SendTECCommand = retval
    End Function

    ''' <summary>
    ''' Returns the message's UTF-8 bytes followed by one check byte. The check starts at &amp;HFF
    ''' and XORs in each character code. For "A" (code &amp;H41) the check is &amp;HFF Xor &amp;H41
    ''' = &amp;HBE, giving bytes &amp;H41, &amp;HBE; an empty message yields the single byte
    ''' &amp;HFF.
    ''' </summary>
    Public Function CRC08(ByVal Message As String) As Byte()
        Dim CRCByte As Byte
        Dim crc As Long
        Dim i As Integer
        Dim enc As Text.UTF8Encoding = New Text.UTF8Encoding()

        Dim BSource As Byte() = enc.GetBytes(Message)
        crc = &HFF
        For i = 1 To Len(Message)
            crc = Asc(Mid(Message, i, 1)) Xor crc
        Next
        CRCByte = CByte(crc)
        i = UBound(BSource)

        ReDim Preserve BSource(i + 1)

        BSource(i + 1) = CRCByte
        Return BSource

    End Function


    ''' <summary>
    ''' Applies a new setpoint at once on the caller's thread by running a control pass and a status
    ''' update, without waiting for the collector's next cycle. managepeltier sees the change as a
    ''' setpoint step and resets peltiercontrol, and calcstatus drops to notready.
    ''' </summary>
    Public Sub changepeltiersetpoint(ByVal newtemp As Single)
        teccontrol.setpoint = newtemp
        teccontrol.managepeltier()
        teccontrol.calcstatus()
    End Sub


    ''' <summary>
    ''' Column titles for the debug stream; outputpeltierdebugdata supplies the rows.
    ''' </summary>
    Function outputpeltierdebugheader() As String
        Dim msg As String = ""
        msg += "time/date,taim,thotlimit,peltier.prevcount,TPPRISM,TPEXTAMB,TPSPARE1,TPSPARE2,TPCOMBIN,TPPCONT,TPPHOT,"
        msg += "temprt[0],[1],[2],[3],[4],[5],[6],FanPower,PCBTemp,VOut,VOutMon,"
        msg += "correctionamount,tickcount,"
        msg += "avgdark,maxmd,workings.pix,workings.ns,workings.linns,presserposition(),fanpower,peltierfanmaxspeed" & vbCrLf
        Return msg
    End Function

    ''' <summary>
    ''' Builds one comma-separated debug row: time, peltier aim, hot limit, sample count, the seven
    ''' tempdegc and seven temprt values, fan power, PCB temperature, both voltages, the correction,
    ''' tickcount, presser state and the fan targets, ending with CR LF.
    ''' </summary>
    Public Function outputpeltierdebugdata(ByVal correctionamount As Single) As String
        Dim msg As String
        Dim i As Integer
        Dim dt As DateTime = Now
        msg = ""
        msg += dt.ToString("dd/MM/yy HH:mm:ss") & ","
        msg += peltier.taim.ToString & ","
        msg += teccontrol.thotlimit.ToString & ","
        msg += peltier.prevcount.ToString & ","

        For i = 0 To 6
            msg += teccontrol.tempdegc(i).ToString & ","
        Next
        For i = 0 To 6
            msg += teccontrol.temprt(i).ToString & ","
        Next

        msg += tecdatablocktx.fanpower.ToString & ","
        msg += tecdatablockrx.pcbtemp.ToString & ","
        msg += tecdatablockrx.volt(0) & ","
        msg += tecdatablockrx.volt(1).ToString & ","

        msg += correctionamount.ToString & ","

        msg += tickcount.ToString & ","

        ' CInt(True) is -1, so Abs writes 1 for presser down and 0 for up.
        msg += Math.Abs(CInt(presserposition())).ToString & ","


        msg += tecdatablocktx.fanpower.ToString & ","
        msg += peltierfanmaxspeed.ToString & vbCrLf

        Return msg
    End Function


    ''' <summary>
    ''' Only records the request; managefans treats a nonzero fanstatus as on when it ramps
    ''' tecdatablocktx.fanpower.
    ''' </summary>
    Public Sub Fan(ByVal FanOn As Byte)
        fanstatus = FanOn

    End Sub

    Function FanSetPower(ByVal power As Byte) As Char
        FanSetPower = SendTECFanPower(power)
    End Function

    Public Sub PeltierPower(ByVal PeltierOn As Byte)

    End Sub


    ''' <summary>
    ''' Returns PRESSERDOWN (True) or PRESSERUP (False). config.temp.disablepresser values 1 and 2
    ''' force down and up; otherwise Presser_Status is mapped through presserswitchtype. For
    ''' example, a new-type switch with presser character 'O' gives Presser_Status 1, which is True,
    ''' inverted to False, so up.
    ''' </summary>
    Public Function presserposition() As Boolean
        'logic needs to be have changed to reflect correct vocabulary
        Dim retval As Boolean
        Static prevpres As Boolean
        If config.temp.disablepresser = 1 Then
            Return PRESSERDOWN
        ElseIf config.temp.disablepresser = 2 Then
            Return PRESSERUP
        Else

            retval = (Presser_Status <> 0)
            If presserswitchtype = PRESSERSWITCHTYPE_OLD Then
            ElseIf presserswitchtype = PRESSERSWITCHTYPE_NEW Then
                retval = Not retval
            Else
                retval = True
            End If
            If prevpres <> retval Then

            End If

            prevpres = retval


            Return retval
        End If
    End Function

    Public Sub collecttempdata(ByVal waitfornew As Byte)
    End Sub

    ''' <summary>
    ''' Inverts convertdegctoohm with the C term taken as zero by solving Ro*B*T^2 + Ro*A*T + (Ro -
    ''' R) = 0 with the quadratic formula, using the '+' root. With Ro 100, A 0.003908 and B
    ''' -0.0000005775, 109.734 ohms gives about 25.0.
    ''' </summary>
    Public Function convertohmtodegc(ByVal value As Double, ByVal cA As Double, ByVal cB As Double, ByVal cC As Double, ByVal cRo As Double) As Double
        'latest version from Google doc - pg 19
        Dim answer As Double
        answer = (-cRo * cA + Math.Sqrt(cRo * cRo * (cA * cA) - 4 * cRo * cB * (cRo - value))) / (2 * cRo * cB)
        Return answer
    End Function

    Public Function convertdegctoohm(ByVal value As Double, ByVal cA As Double, ByVal cB As Double, ByVal cC As Double, ByVal cRo As Double) As Double
        'latest version from Google doc - pg 19
        Dim answer As Double
        ' Resistance from temperature: Ro*(1 + A*T + B*T^2 + C*(T - 100)*T^3). With the default
        ' coefficients and C = 0, 25 degrees gives 100*(1 + 0.0977 - 0.000361) = 109.734 ohms.
        answer = cRo * (1 + cA * value + cB * (value * value) + cC * (value - 100) * (value * value * value))
        Return answer
    End Function


    ''' <summary>
    ''' Opens D2XX device 0 into ftHandle_ComPortTEC at 19200 baud 8N1 with 1 s timeouts; the
    ''' settings are skipped if the open fails. It then sets defaults of fan 100 and aim 20, reads
    ''' the version over the serial path, and appends six default sensor calibration blocks.
    ''' </summary>
    Public Sub IniPeltierPsu()
        Dim rates() As Single = {100, 100}
        Dim comrx As String = ""
        Dim ftStatus As D2XX_mod.FT_STATUS
        Dim i As Byte
        Dim sensorcalib As classTECSensorCalibBlock

        ftStatus = D2XX_mod.FT_Open(0, ftHandle_ComPortTEC)
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then
            ftStatus = D2XX_mod.FT_SetBaudRate(ftHandle_ComPortTEC, 19200)
            ftStatus = D2XX_mod.FT_SetDataCharacteristics(ftHandle_ComPortTEC, D2XX_mod.FT_BITS.FT_BITS_8, D2XX_mod.FT_STOP.FT_STOP_BITS_1, D2XX_mod.FT_PARITY.FT_PARITY_NONE)
            ftStatus = D2XX_mod.FT_SetTimeouts(ftHandle_ComPortTEC, 1000, 1000)

        End If

        Peltier_Output(0)
        tecdatablocktx.fanpower = 100
        tecdatablocktx.aimtemp = 20
        TECStatusErr = 0
        TECStatusReset = 0
        TEC_Reset()
        Dim retval As Char
        retval = ReadTECVersion(PsuVer)
        ' collectdata indexes tecsensorcalib 0 to 5, so only the first six blocks ever added are
        ' read; setup also appends six each time it runs.
        For i = 0 To 5
            sensorcalib = New classTECSensorCalibBlock
            sensorcalib.Ro = 100
            sensorcalib.A = 0.003908
            sensorcalib.B = -0.0000005775
            sensorcalib.C = 0
            tecsensorcalib.Add(sensorcalib)
        Next i
    End Sub

    ''' <summary>
    ''' Control passes since the prism last left tolerance, capped at 59. managepeltier needs at
    ''' least 10 before it sets peltiercontrol, and peltierinitset resets the count to -1.
    ''' </summary>
    Public tickcount As Integer = -1
    ''' <summary>
    ''' Shared control object: its start thread, changepeltiersetpoint, startstoppeltier and the
    ''' module helpers all act on it.
    ''' </summary>
    Public teccontrol As New classteccontrol
    Public tectest As New classtectest

    ''' <summary>
    ''' Calibration for each raw sensor index 0 to 5, filled by IniPeltierPsu and setup.
    ''' </summary>
    Public tecsensorcalib As New List(Of classTECSensorCalibBlock)
    ''' <summary>
    ''' Resistance scale factors for each sensor, loaded from and saved to the sensor database.
    ''' </summary>
    Public tempconsts As New classtempconsts


    ''' <summary>
    ''' Holds the aim sent to the controller and the sample history used by managepeltier.
    ''' </summary>
    Public peltier As New classpeltier


    ''' <summary>
    ''' Starts or stops control according to config.temp.mode, but only when the instrument uses a
    ''' peltier. Turning on resets the controller, switches on with settings reinitialised, and
    ''' clears the peltier status and sample count so the slopes are rebuilt.
    ''' </summary>
    Public Sub startstoppeltier()
        Dim retval As Char

        If instrument.usepeltier = 0 Then Exit Sub

        If config.temp.mode <> 0 Then
            retval = SendTECReset()
            switchpeltier(True, True)
            'reset signal
            peltier.status = 0
            peltier.prevcount = 0
        Else
            switchpeltier(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag that the collector thread acts on at its next cycle: auto power when control
    ''' turns on, zero fan and fixed zero power when it turns off. With resetsettings,
    ''' peltierinitset first chooses the heating or cooling limits. The current fan power is resent
    ''' in every case.
    ''' </summary>
    Public Sub switchpeltier(ByVal mode As Boolean, Optional ByVal resetsettings As Boolean = True)
        'resetsettings means the tec has been turned off or turned back on, as opposed to a power failure
        If mode = True Then
            teccontrol.teccontrol = True
            If resetsettings Then
                peltierinitset()

            End If

        Else
            teccontrol.teccontrol = False

        End If
        TEC.SendTECFanPower(tecdatablocktx.fanpower)
    End Sub

    ''' <summary>
    ''' Primes control for a new run. The aim starts at the setpoint, and whether the prism reading
    ''' in slot 4 is above or below the setpoint picks the cooling or heating hot limit. For
    ''' example, setpoint 20, prism 25 and tempdegc(1) 22 give cooling, thotlimit 37 and offset 15.
    ''' </summary>
    Public Sub peltierinitset()
        collecttempdata(0)

        Dim tpcont As Single = teccontrol.tempdegc(4)
        peltier.taim = teccontrol.setpoint


        If tpcont - teccontrol.setpoint > 0 Then
            'Its too hot, need to cool it
            teccontrol.thotlimit = teccontrol.tempdegc(1) + PELTTHOTCOOL
            TEC.thotlimitoffset = PELTTHOTCOOL
            ' The low two status bits hold the mode: &HFC clears them, then 1 marks cooling and 2
            ' heating.
            peltier.status = CByte((peltier.status And &HFC) + 1)
        Else
            'Its too cold, need to heat it
            teccontrol.thotlimit = teccontrol.tempdegc(1) + PELTTHOTHEAT
            TEC.thotlimitoffset = PELTTHOTHEAT
            peltier.status = CByte((peltier.status And &HFC) + 2)
        End If

        ' Restarts the tick count and sample count so managepeltier waits for fresh samples before
        ' settling or computing slopes.
        tickcount = -1
        peltier.prevcount = 0
        ' Loads the gain set for the selected method's tube length. systemdifftol 0 makes the next
        ' fan check in modes 0 and 4 switch on for any positive gap.
        teccontrol.peltierrange(CInt(globals.methods.selectedmethod.tubelength))
        TEC.systemdifftol = 0
    End Sub

    ''' <summary>
    ''' True while calcstatus reports stable.
    ''' </summary>
    Public Function intick() As Boolean
        intick = (teccontrol.status = classteccontrol.statuses.stable)


    End Function


    ''' <summary>
    ''' Sends bytes 0 to 255 once and times the write; testdata has 257 slots, of which the first
    ''' 256 are written.
    ''' </summary>
    Public Sub serialporttest()
        Dim i As Integer
        Dim data As New Collections.Generic.List(Of Byte), timer As New Stopwatch

        For i = 0 To 255
            data.Add(CByte(i))
        Next
        Dim testdata(256) As Byte
        data.CopyTo(testdata)
        timer.Start()
        tec.ComPortTEC.Write(testdata, 0, 256)

        timer.Stop()
    End Sub

    ''' <summary>
    ''' Turns a 0..255 fan demand into 0, or 50 to 100 in steps of 10, with hysteresis. The static
    ''' thresholds start at the band edges. Moving up a band lowers that band's threshold by 3, and
    ''' moving down raises the next threshold up by 3, so a demand must pass the shifted edge before
    ''' the band changes again. If the threshold to be shifted was already moved, all thresholds
    ''' return to their defaults instead. For example, a first call with 65 gives band 1 and output
    ''' 60, and threshold 60 becomes 57, so a later 58 still gives 60.
    ''' </summary>
    Public Function fanhysteresis(fanspeed As Byte) As Byte
        Dim speeds() As Integer = {50, 60, 70, 80, 90, 100}
        Static currentspeeds() As Integer = {50, 60, 70, 80, 90, 100}
        Dim spddec As Integer = 3
        Static previousrange As Integer = -1
        Static Dim fanstabilitytimer As New Stopwatch
        Dim perc As Integer = CInt(fanspeed)
        Dim j As Integer
        Dim prevfanspeedrange As Integer = -1

        ' The band is one less than the index of the first threshold above the demand; a demand
        ' below currentspeeds(0) gives -1.
        For j = 0 To UBound(currentspeeds)
            If perc < currentspeeds(j) Then
                prevfanspeedrange = j - 1
                Exit For
            End If
        Next
        If perc >= currentspeeds(5) Then
            prevfanspeedrange = 5
        End If

        ' Reset also stops the stopwatch, so it restarts on every in-band call and then times how
        ' long the demand has stayed below the lowest band.
        If prevfanspeedrange >= 0 Then
            fanstabilitytimer.Reset()
            If Not fanstabilitytimer.IsRunning Then
                fanstabilitytimer.Start()
            End If
        End If

        If previousrange < prevfanspeedrange Then
            'increase the fan speed
            'alter the maxium speed backwards
            If currentspeeds(prevfanspeedrange) = speeds(prevfanspeedrange) Then
                currentspeeds(prevfanspeedrange) -= spddec
            Else
                For j = 0 To currentspeeds.Length - 1
                    currentspeeds(j) = speeds(j)
                Next
            End If
        ElseIf previousrange > prevfanspeedrange Then

            If currentspeeds(prevfanspeedrange + 1) = speeds(prevfanspeedrange + 1) Then
                currentspeeds(prevfanspeedrange + 1) += spddec
            Else
                For j = 0 To currentspeeds.Length - 1
                    currentspeeds(j) = speeds(j)
                Next
            End If
        End If

        previousrange = prevfanspeedrange

        ' Below every band the fan still gets 50 for 60 s after the last in-band demand, then 0.
        ' With no earlier in-band demand it returns 0 at once.
        If prevfanspeedrange = -1 Then
            'time
            If fanstabilitytimer.IsRunning = False Then
                Return 0
            Else
                If fanstabilitytimer.Elapsed.TotalSeconds < 60 Then 'if not stationary for 1 minute
                    Return 50
                Else
                    fanstabilitytimer.Stop()
                    Return 0
                End If
            End If
        Else
            ' For example, band 3 gives 80.
            Return CByte(50 + prevfanspeedrange * 10)
        End If
    End Function

    ''' <summary>
    ''' Control state and logic, run on a background thread: per-sensor temperatures, a 240-sample
    ''' history, the stability status, and the stopwatches that other code reads.
    ''' </summary>
    Public Class classteccontrol
        Enum statuses As Byte
            notready = 0
            startingup = 1
            unstable = 2
            stable = 3
            errorprobes = 4
            errorcomms = 5
            disabled = 6
        End Enum

        ''' <summary>
        ''' Flags shared with the thread: it sets running and updating for other code to read, pause
        ''' skips collection and control, and finish ends the loop.
        ''' </summary>
        Public running As Boolean
        Public updating As Boolean
        Public pause As Boolean
        Public finish As Boolean

        ''' <summary>
        ''' teccontrol requests closed-loop control. teccontrolfix skips the on/off handling and the
        ''' control steps. teconttrolstoppedduetoerror records that calcstatus turned the output off
        ''' because of an error, so it can turn it back on later.
        ''' </summary>
        Public teccontrol As Boolean = False
        Public teccontrolfix As Boolean = False
        Public teconttrolstoppedduetoerror As Boolean = False
        Public setpointfromactmethod As Boolean = True       'if the selected meth changes the setpoint should change too
        Public tempaverage As Integer = 1 'The most recent sample of data takes up 1 spot, therefore 2 makes an average of the last 2 samples one of which is the most recent.
        'probe temps read on the physical scale rather adjusted to the digital ohms for the temp with trimming offset in the case of some probes; median and 4 back
        Public temprt(7) As Single
        'physical temperature calculated e.g. prisms 1009.2 ohms = 25.5 degC
        Public tempdegcunscaled(7) As Single
        'prism median (but since all data multiplied together, average value)
        Public tempdegc(8) As Single
        'prism median and 4 back
        Public previoustemps(8, 240) As Single
        ''' <summary>
        ''' Number of valid columns in previoustemps, capped at 239; calcstatus needs more than 5.
        ''' </summary>
        Public noofprevioustemps As Integer = 0
        'fan v.out
        Public vout As Single
        'fan vout monitor
        Public voutmon As Single
        'aim temp
        Public taim As Single
        'thotlimit temperature which the system can get to before peltier shuts down
        Public thotlimit As Single
        ''' <summary>
        ''' Runs while the prism stays within the method's stability tolerance in stability mode 2.
        ''' </summary>
        Public timerInStabTol As New Stopwatch
        ''' <summary>
        ''' Started when calcstatus first reports stable and stopped when it leaves stable.
        ''' </summary>
        Public swInTick As New Stopwatch
        Public status As classteccontrol.statuses = classteccontrol.statuses.notready
        Public setpoint As Single = 20

        ''' <summary>
        ''' Launches the collector on a background thread, which does not keep the process alive;
        ''' setup should have opened the port first.
        ''' </summary>
        Public Sub start()

            Dim coreworker As Thread
            coreworker = New Thread(AddressOf ThreadTaskTECCollect)

            coreworker.IsBackground = True
            coreworker.Start()

        End Sub

        ''' <summary>
        ''' Opens the port if needed, drains it, sets fan and peltier power to zero and adds default
        ''' calibrations. It then makes sure the PID terms in controller memory are 75, 0.1 and 0.5.
        ''' It returns True when the last exchange, or a final version read, answers 'Y'.
        ''' </summary>
        Public Function setup() As Boolean
            Dim retval As Char

            If Not ComPortTEC.IsOpen Then
                ComPortTEC.ReadTimeout = 1000
                ComPortTEC.WriteTimeout = 1000
                ComPortTEC.Open()
            End If
            'setup code for comms tec should be here

            TECFlushData()
            tecdatablocktx.aimtemp = 20
            TECStatusErr = 0
            TECStatusReset = 0


            ' Each later step runs only if the previous one answered 'Y'.
            retval = ReadTECVersion(PsuVer)
            If retval = "Y" Then
                tecdatablocktx.fanpower = 0
                retval = SendTECFanPower(0)
            End If
            If retval = "Y" Then
                Dim fanpowerset As Single = 0
                retval = SendTECPeltPowerFixed(fanpowerset)
            End If

            ' The blocks are appended, not replaced: a second call leaves twelve, and collectdata
            ' reads only the first six.
            For i As Integer = 0 To 5
                Dim sensorcalib As New classTECSensorCalibBlock
                sensorcalib.Ro = 100
                sensorcalib.A = 0.003908
                sensorcalib.B = -0.0000005775
                sensorcalib.C = 0
                tecsensorcalib.Add(sensorcalib)
            Next
            Dim setdefaultPID As Boolean = False
            Dim PIDWriteRequired As Boolean = False

            Dim dataasstring As String = ""
            ' Each term is 8 bytes, at 224, 232 and 240. It comes back as 16 hex digits and is
            ' decoded to text such as "075.0000" before it is parsed.
            retval = ReadTECNVMemory(224, 8, dataasstring)
            dataasstring = convertHexStringToString(dataasstring)
            'discount the data string as it may not be contiguos as loaded 64 bit integer probably will not be with 32 bit runtime
            If (retval <> "Y" Or dataasstring = "00000000" Or dataasstring = "") Then
                setdefaultPID = True
            Else
                If Not Single.TryParse(dataasstring, tecP) Then setdefaultPID = True
            End If
            retval = ReadTECNVMemory(232, 8, dataasstring)
            dataasstring = convertHexStringToString(dataasstring)
            If (retval <> "Y" Or dataasstring = "00000000" Or dataasstring = "") Then
                setdefaultPID = True
            Else
                If Not Single.TryParse(dataasstring, tecI) Then setdefaultPID = True
            End If
            retval = ReadTECNVMemory(240, 8, dataasstring)
            dataasstring = convertHexStringToString(dataasstring)
            If (retval <> "Y" Or dataasstring = "00000000" Or dataasstring = "") Then
                setdefaultPID = True
            Else
                If Not Single.TryParse(dataasstring, tecD) Then setdefaultPID = True
            End If
            ' Compared as text rounded to one decimal, so a stored 74.96 counts as 75.0 and is not
            ' rewritten. Values are written back as 8-character text such as "075.0000", one
            ' character per memory byte.
            If setdefaultPID Or tecP.ToString("0.0") <> "75.0" Then
                tecP = 75
                dataasstring = tecP.ToString("000.0000")
                retval = SendTECNVMemory(224, 8, dataasstring)
                PIDWriteRequired = True
            End If
            If setdefaultPID Or tecI.ToString("0.0") <> "0.1" Then
                tecI = 0.1
                dataasstring = tecI.ToString("000.0000")
                retval = SendTECNVMemory(232, 8, dataasstring)
                PIDWriteRequired = True
            End If
            If setdefaultPID Or tecD.ToString("0.0") <> "0.5" Then
                tecD = 0.5
                dataasstring = tecD.ToString("000.0000")
                retval = SendTECNVMemory(240, 8, dataasstring)
                PIDWriteRequired = True
            End If
            ' retval here is the status of the last write attempted.
            If setdefaultPID And retval <> "Y" Then
                'the TEC is not responding
                globals.msgpopup.showdialog("System Message", "Unable to write the TEC PID settings.", "Quit,,,", Windows.Forms.MessageBoxButtons.YesNoCancel, False, False, False, False, False, False, False)
            End If

            ' After any write the controller is reset and given 500 ms. retval is cleared so that
            ' the version read below decides the result.
            If PIDWriteRequired Or setdefaultPID Then
                'the volatile memeory deletes itself on reset
                retval = SendTECReset()
                Threading.Thread.Sleep(500)
                retval = Nothing
            End If

            If retval <> "Y" Then
                retval = ReadTECVersion(PsuVer)
            End If


            Return (retval = "Y")
        End Function


        ''' <summary>
        ''' Turns pairs of hex digits back into characters, so "3735" gives "75". The loop bound
        ''' (Length - 1) / 2 is fractional: 16 digits run j from 0 to 7, and no digits run no
        ''' passes. An odd length reaches past the end, and the exception returns an empty string.
        ''' </summary>
        Private Function convertHexStringToString(ByRef indata As String) As String
            Dim outdata As String = ""
            Try
                For j As Double = 0 To CDbl((indata.Length - 1) / 2)
                    'divided by 2 because converted 2 bytes at time
                    outdata += Chr(Convert.ToByte(indata.Substring(CInt(j * 2), 2), 16))

                Next

            Catch ex As Exception
                outdata = ""

            End Try


            Return outdata
        End Function

        ''' <summary>
        ''' Inverse of convertHexStringToString: each character becomes two uppercase hex digits.
        ''' </summary>
        Private Function convertStringToHexString(ByRef indata As String) As String
            Dim outdata As String = ""
            For j As Integer = 0 To indata.Length - 1
                outdata &= Asc(indata.Substring(j, 1)).ToString("X02")
            Next
            Return outdata
        End Function

        Private Function getconfiguration() As Boolean
            'The tricky bit to getting th tec working at the start up
            'is that it has to be turned on
            'To do so it needs all the scale factor info in its RAM
            '250usec max per memory location .5 msec or 2000 commands/sec
            '
            'scale factors are in blocks of 10 bytes at 224
            'VDD SN E F
            'CFG 2 Bytes compress or DEBUG (C00,D04) Debug for debug info
            'Vout trim (1:4) 2bytes scale factors 00=00 250msec 00 = 3.6864MHz .. FF slowest
            'serial number e.g. 00000000 - 9999999999999998 4 bytes
            'A-D, C-F scale factors 4 bytes

            Return True

        End Function

        Private Function setconfiguration() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Shifts every history column one place older, dropping column 239. It then writes the
        ''' seven current tempdegc values into column 0 and peltier.taim into row 7. calcstatus
        ''' reads row 4, the prism copy, to judge stability.
        ''' </summary>
        Public Sub updateprevious()
            Dim j As Integer, i As Byte
            j = 239

            Do While j >= 1

                For i = 0 To 7
                    previoustemps(i, j) = previoustemps(i, j - 1)
                Next
                j -= 1
            Loop

            For i = 0 To 6
                previoustemps(i, 0) = tempdegc(i)
            Next
            previoustemps(7, 0) = TEC.peltier.taim

            If noofprevioustemps < 239 Then
                noofprevioustemps = noofprevioustemps + 1
            End If

            If noofprevioustemps > 1 Then

                For i = 0 To 6
                    If previoustemps(i, 0) - previoustemps(i, 1) > 5 Then
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Copies set A (200), B (100) or C (any other length) into the module's active gains.
        ''' managepeltier calls this every pass, which also undoes its own one-pass overrides.
        ''' </summary>
        Public Sub peltierrange(ByVal tubelength As Integer) 'Change PID parameters depending on the tubelength
            If tubelength = 200 Then
                diffToSet = setA_diffToSet
                diffFromSet = setA_diffFromSet
                slopeToSet = setA_slopeToSet
                slopeFromSet = setA_slopeFromSet
                slopeqty = setA_slopeqty
            ElseIf tubelength = 100 Then
                diffToSet = setB_diffToSet
                diffFromSet = setB_diffFromSet
                slopeToSet = setB_slopeToSet
                slopeFromSet = setB_slopeFromSet
                slopeqty = setB_slopeqty
            Else
                diffToSet = setC_diffToSet
                diffFromSet = setC_diffFromSet
                slopeToSet = setC_slopeToSet
                slopeFromSet = setC_slopeFromSet
                slopeqty = setC_slopeqty
            End If
        End Sub

        ''' <summary>
        ''' Collector loop. Each pass of about one second reads the controller and applies on/off
        ''' transitions. It runs fan and peltier control when there is no temperature error, updates
        ''' history and status, handles the stability timer and optionally logs. pause skips
        ''' everything except logging.
        ''' </summary>
        Private Sub ThreadTaskTECCollect()
            ' Last on/off state applied to the controller, so power commands are sent only when
            ' teccontrol changes.
            Static Dim tecpsu As Boolean = False
            finish = False
            Dim timer1 As New Stopwatch

            noofprevioustemps = 0


            timer1.Reset()
            running = True ' read by core
            Do
                timer1.Reset()
                timer1.Start()
                If Not pause Then
                    updating = True  ' read by core
                    collectdata()
                    If Not teccontrolfix Then
                        If teccontrol <> tecpsu Then
                            If teccontrol Then
                                TEC.SendTECPeltPowerAuto()
                            Else
                                turnTECoff(True)
                            End If
                            tecpsu = teccontrol
                        End If
                        ' Any error bit, including the comms value 128, suspends fan and peltier
                        ' adjustment for this pass.
                        If teccontrol And TECtemperr = 0 Then
                            managefans()
                            managepeltier()
                        End If
                    End If
                    ' History and status are updated even when control is off or in error.
                    updateprevious()
                    calcstatus()
                    If methods.items.Count > 0 Then 'fix error 16th feb 11
                        ' Stability mode 2: the timer starts when the sensor's buffer timer is
                        ' running and the prism, rounded to 0.1, is within tolerance; for example,
                        ' setpoint 20, tolerance 0.2 and prism 20.14 (rounded to 20.1). It stops
                        ' and clears when the buffer timer stops or the reading leaves tolerance.
                        If methods.selectedmethod.stability.mode = 2 Then 'Stability tol
                            If polsensor.pol.timerBufferFull.IsRunning And Not timerInStabTol.IsRunning Then
                                'trigger condition to start the stability tol timer
                                If Math.Abs(Math.Round(tec.teccontrol.tempdegc(0), 1) - tec.teccontrol.setpoint) <= methods.selectedmethod.stability.value Then
                                    timerInStabTol.Reset()
                                    timerInStabTol.Start()
                                End If
                            End If
                            If Not polsensor.pol.timerBufferFull.IsRunning And timerInStabTol.IsRunning Then
                                'if the timer hasnt started yet but then goes out of the buffer zone
                                timerInStabTol.Stop()
                                timerInStabTol.Reset()
                            End If
                            If polsensor.pol.timerBufferFull.IsRunning And timerInStabTol.IsRunning Then
                                'if the time has started and we need to stop it
                                If Math.Abs(Math.Round(tec.teccontrol.tempdegc(0), 1) - tec.teccontrol.setpoint) > methods.selectedmethod.stability.value Then
                                    timerInStabTol.Stop()
                                    timerInStabTol.Reset()
                                End If
                            End If
                        End If
                    End If
                End If

                ' Logging runs on every pass, even while paused.
                If config.service.recordtempdata Then
                    recordtempdatatocard()
                End If

                'wait for rest of sampleing time or exit
                Do While timer1.ElapsedMilliseconds < 1000 And Not finish
                    ' Sleeps in 50 ms steps to fill out the second, so setting finish ends the
                    ' wait within about 50 ms.
                    System.Threading.Thread.Sleep(50)
                Loop

            Loop While Not finish

            ' On exit control is switched off, which also resends the current fan power.
            TEC.switchpeltier(False)
            running = False


        End Sub

        ''' <summary>
        ''' Sets fan power to 0 and fixed peltier power to 0. With clearprevtemps the history count
        ''' restarts, so calcstatus reports notready until six new samples exist.
        ''' </summary>
        Private Sub turnTECoff(Optional ByVal clearprevtemps As Boolean = True)

            'empty the tec prevtemps
            'turn the peltier input current to off
            tec.tecdatablocktx.fanpower = 0
            tec.SendTECFanPower(0)

            Dim power As Single = 0
            tec.SendTECPeltPowerFixed(power)

            If clearprevtemps Then
                noofprevioustemps = 0
            End If


        End Sub

        ''' <summary>
        ''' Maps error bits and recent history to a status. With errors, the output is switched off
        ''' once; 128 gives errorcomms and other bits give errorprobes, each logged only when the
        ''' last syslog text differs. Without errors, it recovers from an earlier error stop,
        ''' follows the method setpoint, and reports stable when the five newest prism readings are
        ''' all within config.temp.ticktolmax of the setpoint.
        ''' </summary>
        Public Sub calcstatus()
            Dim i As Integer
            Dim ticks As Integer = 0
            Dim tolChanged As Boolean = False
            Static prevsetpoint As Double
            If TECtemperr <> 0 Then
                'stop the tec control algorithm
                If (config.temp.mode And Not teconttrolstoppedduetoerror) Then
                    teconttrolstoppedduetoerror = True
                    turnTECoff(False)
                End If

                'the communications with the TEC have failled
                'or there are tec temp faults
                If TECtemperr = 128 Then
                    status = statuses.errorcomms
                    If syslog.text Is Nothing OrElse syslog.text <> "TEC Comms Error" Then
                        syslog.add(classsyslog.types.err, "TEC Comms Error")
                    End If
                Else
                    'the temp probes are faulty not communications
                    status = statuses.errorprobes
                    ' Only the "Temp. error:" prefix is compared, so a change in the reported
                    ' values does not log again.
                    If syslog.text Is Nothing OrElse syslog.text.Substring(0, 12) <> "Temp. error:" Then
                        syslog.add(classsyslog.types.err, "Temp. error: " & TECtemperr.ToString & ". (" & TECerrstr & ")")
                    End If
                End If

            Else 'no tec temperr
                ' After an error stop, control is turned back on without reinitialising settings,
                ' and auto power is requested.
                If (config.temp.mode And teconttrolstoppedduetoerror) Then
                    'turn back on
                    teconttrolstoppedduetoerror = False
                    TEC.switchpeltier(True, False)
                    TEC.SendTECPeltPowerAuto()
                End If

                If methods.items.Count = 0 Then
                    status = statuses.notready
                Else 'tec is running so ...

                    If setpointfromactmethod Then
                        ' Selecting method index 1 leaves setpoint at its last value.
                        If methods.selected <> 1 Then
                            Try
                                setpoint = CSng(methods.items(methods.selected).settemp)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    ' Compared at two decimals, so a change from 20.001 to 20.004 does not count
                    ' as a new setpoint.
                    If Math.Round(setpoint, 2) <> Math.Round(prevsetpoint, 2) Then
                        'if the aim temperature has changed then status changes to not ready until the temps stabilise
                        status = statuses.notready
                        prevsetpoint = setpoint
                        tolChanged = True
                    End If
                    ' For example, with ticktolmax 0.1, setpoint 20 and last five readings 20.05,
                    ' 19.95, 20.02, 20.08 and 19.97, there are five ticks and the status is
                    ' stable. With only four matching, the status becomes unstable, except that
                    ' notready persists until a pass with all five.
                    If noofprevioustemps > 5 Then
                        For i = 0 To 4
                            If Math.Abs(previoustemps(4, i) - setpoint) < config.temp.ticktolmax Then
                                ticks += 1
                            End If
                        Next
                        If ticks = 5 Then
                            status = statuses.stable
                            If Not swInTick.IsRunning Then
                                swInTick.Reset()
                                swInTick.Start()
                            End If
                        Else
                            If status <> statuses.notready Then

                                status = statuses.unstable
                            End If
                            swInTick.Stop()
                        End If
                    Else
                        status = statuses.notready
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' One control pass. It records hot-side history, sets the fan demand by
        ''' config.service.fanmode, and, once enough samples exist, computes a correction from the
        ''' prism's error and slope. The correction becomes a new aim, peltier.taim = PCONT -
        ''' correction, kept within a length-dependent distance of the setpoint. These steps run
        ''' only when config.temp.mode is nonzero; the debug row and the taim copy happen either
        ''' way.
        ''' </summary>
        Public Sub managepeltier()

            'initialve warm up can go quicker and not cause overshoot because the time constant lower
            'When close to the TAIM point time constant higher (more stable (bigger overshoot))
            Const FROMTHOTLIMITCOOL As Boolean = True
            Const FROMHEATCOOL As Boolean = True
            Const NONE As Boolean = False
            Dim temp_change_per_min_limit As Single
            Dim amendedtAIM As Single
            Dim minAMax(2), minBMax(2) As Single
            Dim minmaxqty As Byte
            Dim i As Integer
            Dim minminqty As Integer = 10

            ' Static locals persist between passes. The thotlimitoffset and previoustemps declared
            ' here shadow the module offset and the class history array of the same names, so the
            ' fan logic below changes neither of those.
            Static Dim prevsetpoint As Single = 0
            Static Dim thotlimitoffset As Single = 0
            Static Dim prevsettempfall As Single = 0
            Static Dim counter As Integer = 0
            Static Dim camptakeoffcorrection As Single = 0
            Static Dim prevcorrectionamount As Single = 0
            ' Starting at 255 makes the first pass seed prevsettempfall and prevsetpoint.
            Static Dim prevpeltiercontrol As Byte = 255
            Static Dim prevcorrespcount As Byte = 0
            Dim cooltheninit As Byte = 0
            Static Dim prevtemps As Integer = 0
            Static Dim prevtempscontr As Integer = 0
            Static Dim previoustemps() As Single
            Static Dim prevTC() As Single
            Dim temperature_change_limit As Single
            Dim dirchg As Boolean = False
            Dim updatepeltiersettings As Boolean = False
            Dim doitnow As Boolean = False
            Dim damp As Single
            Dim dynrng As Single = 5
            Dim methlength As Integer = CInt(methods.selectedmethod.tubelength)
            Dim methIs200mm As Boolean = (methlength = 200)
            Dim setpointchange As Byte

            collecttempdata(0)
            ' tpcont is the prism copy that collectdata places in the TPCOMBIN slot.
            Dim tpcont As Single = tempdegc(TPCOMBIN)

            'saves the most recent 60 temperatures to smooth averages
            'cut down the average over a smaller time to be able to predice the direction of the temperature more accurately

            If prevtemps < 60 Then 'less than 2 minutes of temperatures stored
                ' Until 60 values exist the arrays grow by one per pass, so the averages in fan
                ' modes 1 and 3 cover only the samples taken so far.
                ReDim Preserve previoustemps(prevtemps)
                previoustemps(prevtemps) = tempdegc(1)   'midwall Thot
                prevtemps += 1

                ReDim Preserve prevTC(prevtempscontr)
                prevTC(prevtempscontr) = tempdegc(TPPHOT)
                prevtempscontr += 1

            Else
                ' Once full, the oldest value is dropped and the newest goes into slot 59.
                For i = 0 To 58
                    previoustemps(i) = previoustemps(i + 1)
                    prevTC(i) = prevTC(i + 1)
                Next
                previoustemps(59) = tempdegc(1) ' midwall THot
                prevTC(59) = tempdegc(TPPHOT)

            End If

            If prevpeltiercontrol <> 0 Then
                prevsettempfall = tempdegc(TPPCONT)
                prevsetpoint = setpoint
                prevpeltiercontrol = 0
            End If

            ' Nonzero when the setpoint differs from the last pass. It resets peltiercontrol and
            ' peltier.status, and it forces the slope and aim steps below to run.
            setpointchange = CByte(setpoint <> prevsetpoint)
            If setpointchange Then
                TEC.peltiercontrol = 0
                TEC.peltier.status = 0
            End If

            If config.temp.mode Then
                'fans run constant
                If config.service.fanmode = 1 Or config.service.fanmode = 3 Then
                    TEC.Fan(255)
                    ' Proportional fan demand: the average hot-side reading minus the average
                    ' tempdegc(1), divided by FANTOL, times fanmaxspeed. For example, a gap of 2.5
                    ' with FANTOL 5 and fanmaxspeed 100 gives 50; the result is clamped to
                    ' 0..fanmaxspeed.
                    TEC.peltierfanrawspeed = CInt((Linq.Enumerable.Average(prevTC) - Linq.Enumerable.Average(previoustemps)) / FANTOL * config.service.fanmaxspeed)

                    If peltierfanrawspeed > config.service.fanmaxspeed Then
                        peltierfanrawspeed = config.service.fanmaxspeed
                    ElseIf peltierfanrawspeed < 0 Then
                        peltierfanrawspeed = 0
                    End If
                    If config.service.fanmode = 3 Then
                        peltierfanmaxspeed = tec.fanhysteresis(CByte(peltierfanrawspeed))
                    Else
                        peltierfanmaxspeed = peltierfanrawspeed
                    End If

                ElseIf config.service.fanmode = 0 Or config.service.fanmode = 4 Then 'fans dependent on the temp
                    If config.service.fanmode = 0 Then
                        peltierfanrawspeed = 100

                        peltierfanmaxspeed = peltierfanrawspeed
                    Else
                        peltierfanmaxspeed = 100
                    End If

                    ' On/off fan with two hysteresis bands. A gap from tempdegc(1) to the setpoint
                    ' above systemdifftol turns the fan on and lowers the tolerance to 2.
                    ' Otherwise the fan follows the hot side, turning on above tempdegc(1) + 5
                    ' and, once on, staying on until that reading falls to tempdegc(1) + 3; the
                    ' tolerance then returns to 4.
                    If tempdegc(1) - setpoint > systemdifftol Then
                        TEC.Fan(255)
                        If config.service.fanmode = 4 Then peltierfanrawspeed = 100
                        systemdifftol = 2
                        thotlimitoffset = -2
                    Else
                        If tempdegc(TPPHOT) > tempdegc(1) + FANTOL + thotlimitoffset Then
                            TEC.Fan(255)
                            If config.service.fanmode = 4 Then peltierfanrawspeed = 100
                            thotlimitoffset = FANOFFHYSOFFSET
                        Else
                            TEC.Fan(0)
                            If config.service.fanmode = 4 Then peltierfanrawspeed = 0
                            thotlimitoffset = 0
                        End If
                        systemdifftol = 4
                    End If
                ElseIf config.service.fanmode = 2 Then
                    peltierfanrawspeed = 100
                    peltierfanmaxspeed = peltierfanrawspeed
                    TEC.Fan(255)
                End If

                'move the values for the peltiertemperatures/aim temperature along 1 slot
                i = 59
                ' Shifts the 60-column history one place; row 0 holds PCONT readings and row 1 the
                ' prism, newest in column 0.
                Do While i >= 1
                    TEC.peltier.prevsamples(0, i) = TEC.peltier.prevsamples(0, i - 1)
                    TEC.peltier.prevsamples(1, i) = TEC.peltier.prevsamples(1, i - 1)
                    i = i - 1
                Loop
                'least recent temp
                TEC.peltier.prevsamples(0, 0) = tempdegc(TPPCONT)
                'most recent temp to be inserted
                TEC.peltier.prevsamples(1, 0) = tpcont
                ' Number of valid history columns, capped at 59; it is reset to 0 while the
                ' presser is up.
                TEC.peltier.prevcount = TEC.peltier.prevcount + 1
                If TEC.peltier.prevcount > 59 Then TEC.peltier.prevcount = 59

                ' 0.005 is the largest PCONT spread over the checked samples that still counts as
                ' steady.
                temperature_change_limit = 0.005
                ' Incremented every pass and zeroed below whenever the prism leaves tolerance.
                tickcount += 1
                If tickcount > 59 Then tickcount = 59
                'initialise values for the highest and lowest peltier contoller temp

                minAMax(0) = TEC.peltier.prevsamples(0, 0)
                minBMax(0) = TEC.peltier.prevsamples(0, 0)
                minAMax(1) = TEC.peltier.prevsamples(1, 0)
                minBMax(1) = TEC.peltier.prevsamples(1, 0)


                'calculate the highest and lowest peltierTemps
                For i = 0 To 59
                    ' Maximum and minimum of the prism over the ten newest samples; their spread
                    ' is the settling test below.
                    If (i < minminqty And TEC.peltier.prevsamples(1, i) > minBMax(1)) Then
                        minBMax(1) = TEC.peltier.prevsamples(1, i)
                    ElseIf (i < minminqty And TEC.peltier.prevsamples(1, i) < minAMax(1)) Then
                        minAMax(1) = TEC.peltier.prevsamples(1, i)
                    End If
                Next

                ' Restores the tube-length gains before this pass uses them.
                peltierrange(CInt(methods.selectedmethod.tubelength))


                If presserposition() = PRESSERUP Then
                    TEC.peltier.prevcount = 0
                End If

                ' A controller output voltage above 5/30 (about 0.167) counts as heating, with the
                ' hot limit 80 above tempdegc(1). Otherwise it counts as cooling, with the limit
                ' 15 above.
                If tecdatablockrx.volt(TEC_VOLT_VOUT) > (5 / 30) Or cooltheninit = FROMTHOTLIMITCOOL Then
                    thotlimit = tempdegc(1) + PELTTHOTHEAT
                    TEC.thotlimitoffset = PELTTHOTHEAT
                    TEC.peltier.heatcool = TEC.classpeltier.enumheatcool.heat
                Else
                    If cooltheninit = FROMHEATCOOL Then
                        thotlimit = tempdegc(1) + PELTTHOTCOOL + 1
                        TEC.thotlimitoffset = 16
                    Else
                        thotlimit = tempdegc(1) + PELTTHOTCOOL
                        TEC.thotlimitoffset = PELTTHOTCOOL
                    End If
                    TEC.peltier.heatcool = TEC.classpeltier.enumheatcool.cool
                End If

                ' Settled when the ten-sample spread is under twice peltieraccuracylimit, the
                ' prism is within that limit of the setpoint, and at least 10 passes have gone by.
                ' For example, a limit of 0.05 needs a spread below 0.1 and an error below 0.05.
                ' Settling clears the low three status bits and latches peltiercontrol to 1;
                ' otherwise the status is 4.
                If minBMax(1) - minAMax(1) < globals.instrument.peltieraccuracylimit * 2 And Math.Abs(tpcont - setpoint) < globals.instrument.peltieraccuracylimit And TEC.tickcount >= 10 Then
                    TEC.peltier.status = CByte(TEC.peltier.status And &HF8)
                    If TEC.peltiercontrol = 0 Then TEC.peltiercontrol = 1  'ok to set peltiercontrol to 1
                Else
                    TEC.peltier.status = 4
                End If
                ' Any excursion restarts the 10-pass count.
                If minBMax(1) - minAMax(1) > globals.instrument.peltieraccuracylimit * 2 Or Math.Abs(tpcont - setpoint) > globals.instrument.peltieraccuracylimit Then
                    TEC.tickcount = 0
                End If


                ' The slope step needs more than slopeqty history samples, or a setpoint change.
                If TEC.peltier.prevcount > slopeqty Or setpointchange Then
                    ' damp is the prism change over slopeqty passes, positive when rising.
                    damp = TEC.peltier.prevsamples(1, 0) - (TEC.peltier.prevsamples(1, slopeqty))

                    ' In stable or unstable state, with the setpoint more than dynrng (5) from
                    ' tempdegc(1) - 3 in either direction, softer gains are used for this pass
                    ' only.
                    If status = statuses.stable Or status = statuses.unstable Then
                        If methIs200mm Then
                            If setpoint < (tempdegc(1) - 3) - dynrng Or setpoint > (tempdegc(1) - 3) + dynrng Then
                                TEC.diffToSet = 0.37
                                TEC.diffFromSet = 0.37
                                TEC.slopeToSet = 2
                                TEC.slopeFromSet = 2
                                TEC.slopeqty = 20
                                updatepeltiersettings = True
                            End If
                        Else
                            If setpoint < (tempdegc(1) - 3) - dynrng Or setpoint > (tempdegc(1) - 3) + dynrng Then
                                TEC.diffToSet = 0.25
                                TEC.diffFromSet = 0.25
                                TEC.slopeToSet = 2
                                TEC.slopeFromSet = 2
                                TEC.slopeqty = 20
                                updatepeltiersettings = True

                            End If
                        End If
                    End If


                    ' The predicted error is tpcont + damp/slopeqty - setpoint. When it and damp
                    ' share a sign the prism is moving away and the From gains apply; otherwise
                    ' the To gains apply. For example, setpoint 20, tpcont 20.4, damp 0.2,
                    ' slopeqty 20, diffFromSet 0.5 and slopeFromSet 3 give an error of 0.41 and a
                    ' correction of 0.41*0.5 + 0.2*3 = 0.805.
                    If (tpcont + damp / slopeqty) - setpoint > 0 And damp > 0 Or _
                            (tpcont + damp / slopeqty) - setpoint < 0 And damp < 0 Then
                        'damp > 0 needs to cool

                        If tpcont < setpoint Then
                            'needs to heat
                            camptakeoffcorrection = ((tpcont + damp / slopeqty) - setpoint) * TEC.diffFromSet + damp * TEC.slopeFromSet
                        Else
                            camptakeoffcorrection = ((tpcont + damp / slopeqty) - setpoint) * TEC.diffFromSet + damp * TEC.slopeFromSet
                        End If

                        TEC.peltier.direction = TEC.classpeltier.enumdirection.away
                    Else
                        If tpcont > setpoint Then
                            camptakeoffcorrection = ((tpcont + damp / slopeqty) - setpoint) * TEC.diffToSet + damp * TEC.slopeToSet
                        Else
                            camptakeoffcorrection = ((tpcont + damp / slopeqty) - setpoint) * TEC.diffToSet + damp * TEC.slopeToSet
                        End If

                        TEC.peltier.direction = TEC.classpeltier.enumdirection.towards
                    End If
                    ' The tube-length gains are restored once the correction is formed; for length
                    ' 200 this happens only when they were overridden.
                    If methIs200mm Then
                        If updatepeltiersettings Then
                            peltierrange(methlength)
                            updatepeltiersettings = False
                        End If
                    Else
                        peltierrange(methlength)
                        updatepeltiersettings = False
                    End If

                    ' Global tuning multiplier from the service settings.
                    camptakeoffcorrection *= config.service.tecadjust

                    If methIs200mm Then
                        If status = statuses.stable Or status = statuses.unstable Then
                            If setpoint > (tempdegc(1) - 3) + dynrng Or _
                                            setpoint < (tempdegc(1) - 3) - dynrng Then
                                'reduction to correction when setpoint set near the body temp

                                camptakeoffcorrection /= 1


                                If setpoint > (tempdegc(1) - 3) + dynrng And Math.Abs(tpcont - setpoint) < 0.25 And camptakeoffcorrection > 0 Then
                                    'cooling where it breaches the 5 boundary so needs more reduction.
                                    camptakeoffcorrection /= 1


                                End If
                            Else
                                ' Multiplies the correction by 5 when the aim is more than 1.5
                                ' past the setpoint on the opposite side from the prism and the
                                ' prism is heading towards the setpoint.
                                If taim < setpoint - 1.5 And tpcont > setpoint And TEC.peltier.direction = TEC.classpeltier.enumdirection.towards Then
                                    camptakeoffcorrection *= 5
                                End If
                                If taim > setpoint + 1.5 And tpcont < setpoint And TEC.peltier.direction = TEC.classpeltier.enumdirection.towards Then
                                    camptakeoffcorrection *= 5
                                End If
                            End If
                        End If
                        ' Halves a positive correction when the setpoint is above the band, the
                        ' prism is above the setpoint, and the prism is moving away.
                        If status = statuses.stable Or status = statuses.unstable Then

                            If setpoint > tempdegc(1) - 3 + dynrng And tpcont > setpoint And _
                                    TEC.peltier.direction = TEC.classpeltier.enumdirection.away And _
                                    camptakeoffcorrection > 0 Then
                                'reduction to correction when setpoint set near the body temp
                                camptakeoffcorrection /= 2
                            End If
                        End If
                        ' Largest allowed distance of the new aim from the setpoint: 7 or 6 for
                        ' length 200, 6 or 4 otherwise. The larger value applies when the setpoint
                        ' is outside the band around tempdegc(1) - 3.
                        If setpoint > (tempdegc(1) - 3) + dynrng Or setpoint < (tempdegc(1) - 3) - dynrng Then
                            temp_change_per_min_limit = 7
                        Else
                            temp_change_per_min_limit = 6
                        End If
                    Else
                        ' Other lengths divide by 5 instead under the same conditions, without
                        ' requiring a positive correction.
                        If status = statuses.stable Or status = statuses.unstable Then
                            If setpoint > (tempdegc(1) - 3) + dynrng And tpcont > setpoint And _
                                    TEC.peltier.direction = TEC.classpeltier.enumdirection.away Then
                                'reduction to correction when setpoint set near the body temp
                                camptakeoffcorrection /= 5
                            End If
                        End If
                        If setpoint > (tempdegc(1) - 3) + dynrng Or setpoint < (tempdegc(1) - 3) - dynrng Then
                            temp_change_per_min_limit = 6
                        Else
                            temp_change_per_min_limit = 4
                        End If
                    End If

                    ' When heating is wanted (negative correction, prism below setpoint) and the
                    ' hot side is within 1 of its limit, the aim is still updated here, because
                    ' the steadiness test further down would refuse it.
                    If tpcont < setpoint And tempdegc(TPPHOT) >= thotlimit - 1 And camptakeoffcorrection < 0 Then
                        If status = statuses.stable Or status = statuses.unstable Then
                            amendedtAIM = tempdegc(TPPCONT) - camptakeoffcorrection
                            ' For example, setpoint 30, limit 6, PCONT 28 and correction -10 give
                            ' an amended aim of 38, which is 8 away, so taim becomes 36.
                            If Math.Abs(amendedtAIM - setpoint) <= temp_change_per_min_limit Then
                                TEC.peltier.taim = amendedtAIM
                                cooltheninit = FROMTHOTLIMITCOOL
                            Else
                                If camptakeoffcorrection < 0 Then
                                    TEC.peltier.taim = setpoint + temp_change_per_min_limit
                                Else
                                    TEC.peltier.taim = setpoint - temp_change_per_min_limit
                                End If
                            End If
                        Else
                            TEC.peltier.taim = tempdegc(TPPCONT) - camptakeoffcorrection
                            cooltheninit = FROMTHOTLIMITCOOL
                        End If
                    Else
                        cooltheninit = NONE
                    End If
                    minAMax(0) = TEC.peltier.prevsamples(0, 0)
                    minBMax(0) = TEC.peltier.prevsamples(0, 0)

                    ' Once peltiercontrol is 1, no PCONT samples are checked, so the spread below
                    ' is 0 and the test depends only on the hot side. Before that, the three
                    ' newest PCONT values must agree within 0.005.
                    If TEC.peltiercontrol = 1 Then
                        minmaxqty = 0
                    Else
                        minmaxqty = 3
                    End If
                    'get new high and lowest pcont temperatures
                    For i = 0 To minmaxqty - 1
                        If TEC.peltier.prevsamples(0, i) > minBMax(0) Then
                            minBMax(0) = TEC.peltier.prevsamples(0, i)
                        ElseIf TEC.peltier.prevsamples(0, i) < minAMax(0) Then
                            minAMax(0) = TEC.peltier.prevsamples(0, i)
                        End If
                    Next

                    'peltier correction calc only runs when;
                    'pcont temperature stable
                    'thot below thotlimit
                    If ((minBMax(0) - minAMax(0) < temperature_change_limit And tempdegc(TPPHOT) < thotlimit - 1)) Or setpointchange Then
                        ' Same limit rule as above; outside stable or unstable state the aim is
                        ' set with no limit.
                        If status = statuses.stable Or status = statuses.unstable Then
                            amendedtAIM = tempdegc(TPPCONT) - camptakeoffcorrection
                            If Math.Abs(amendedtAIM - setpoint) <= temp_change_per_min_limit Then
                                TEC.peltier.taim = amendedtAIM
                            Else
                                If camptakeoffcorrection < 0 Then
                                    TEC.peltier.taim = setpoint + temp_change_per_min_limit
                                Else
                                    TEC.peltier.taim = setpoint - temp_change_per_min_limit
                                End If
                            End If
                        Else
                            TEC.peltier.taim = tempdegc(TPPCONT) - camptakeoffcorrection
                        End If
                    Else
                        ' Zeroing affects only the debug row; taim keeps its previous value.
                        camptakeoffcorrection = 0

                    End If
                End If

            End If


            ' Streams one debug row per pass while the peltiercomm debug bit is set.
            If (config.service.debugmode And classconfig.classservice.debugmodes.peltiercomm) <> 0 Then
                colourandconnect.ftdi.commwrite(CInt(colourandconnect.ftdi_com_handle), outputpeltierdebugdata(camptakeoffcorrection))
            End If

            ' The class copy of the aim and the static prevsetpoint are updated on every pass,
            ' even when control mode is off.
            taim = TEC.peltier.taim
            prevsetpoint = setpoint


        End Sub

        ''' <summary>
        ''' Moves tecdatablocktx.fanpower a step toward the demand on each pass; the next data block
        ''' exchange sends it. In mode 0 it rises by 2 toward 100 while fanstatus is on, jumping
        ''' straight to 50 from anything lower, and falls by 2 while off. Mode 4 copies
        ''' peltierfanrawspeed, and modes 1, 2 and 3 ramp toward peltierfanmaxspeed.
        ''' </summary>
        Public Sub managefans()
            Dim fixedfanspeed As Integer = 50
            If config.service.fanmode = 0 Or config.service.fanmode = 4 Then
                If config.service.fanmode = 0 Then
                    If CBool(fanstatus) And tecdatablocktx.fanpower < 100 Then
                        If tecdatablocktx.fanpower < fixedfanspeed Then
                            tecdatablocktx.fanpower = CByte(fixedfanspeed)
                        Else
                            tecdatablocktx.fanpower = tecdatablocktx.fanpower + 2
                        End If
                    ElseIf (fanstatus = False And tecdatablocktx.fanpower > 0) Then

                        tecdatablocktx.fanpower = tecdatablocktx.fanpower - 2


                    End If
                Else
                    'speed = on/off control should be set in the method
                    tecdatablocktx.fanpower = CByte(peltierfanrawspeed)
                End If
            Else 'fanmode = 1 3 2 all handled the same, output is always on if it gets turned off here it is forced off
                If fanstatus Then
                    ' Rising toward a target above 50: from 0 it jumps to 50, otherwise it closes
                    ' half the gap, at least 1. For example, 60 toward 100 goes 80, 90, 95, 97,
                    ' 99, 100, because CInt rounds halves to even. A target of 50 or less is
                    ' applied at once.
                    If tecdatablocktx.fanpower < peltierfanmaxspeed Then
                        If peltierfanmaxspeed > fixedfanspeed Then
                            If tecdatablocktx.fanpower = 0 Then
                                tecdatablocktx.fanpower = CByte(fixedfanspeed)
                            Else
                                Dim fastr As Integer = CInt((peltierfanmaxspeed - tecdatablocktx.fanpower) / 2)
                                If fastr < 1 Then fastr = 1
                                tecdatablocktx.fanpower = tecdatablocktx.fanpower + fastr
                            End If
                        Else
                            tecdatablocktx.fanpower = CByte(peltierfanmaxspeed)
                        End If

                    ElseIf tecdatablocktx.fanpower > peltierfanmaxspeed Then
                        ' Falling toward a lower target goes down 1 per pass.
                        tecdatablocktx.fanpower = tecdatablocktx.fanpower - 1
                    End If

                    ' Except in mode 1, any power under 50 is cut to 0.
                    If config.service.fanmode <> 1 Then
                        If tecdatablocktx.fanpower < fixedfanspeed Then tecdatablocktx.fanpower = 0
                    End If

                ElseIf (fanstatus = False And tecdatablocktx.fanpower > 0) Then
                    tecdatablocktx.fanpower = tecdatablocktx.fanpower - 1
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the controller once per pass. If the module hot-limit offset has changed, it is
        ''' resent first, with up to three tries and a flush after each failure. The data block
        ''' exchange then gets up to three tries. On success the presser state, probe range check
        ''' and converted temperatures are updated. If either step runs out of tries, TECtemperr
        ''' becomes 128 and the previous readings stay.
        ''' </summary>
        Public Function collectdata() As Boolean
            ' Last offset the controller acknowledged; because it starts at 0, an initial offset
            ' of 0 is not sent.
            Static Dim prevthotlimitoffset As Single = 0
            Dim retval As Char
            Dim i As Byte, SensorNo As Byte
            Dim got As Boolean
            got = False

            tecdatablocktx.aimtemp = peltier.taim
            TECtemperr = 0

            'check the temp hot limit hasnt changed
            If thotlimitoffset <> prevthotlimitoffset Then
                i = 0
                Do
                    retval = SendTECTHot(thotlimitoffset)
                    If retval = "Y" Then
                        prevthotlimitoffset = thotlimitoffset
                        got = True

                    Else
                        TECFlushData()
                        i = CByte(i + 1)
                    End If
                    System.Threading.Thread.Sleep(100) 'necessary dont know how

                Loop Until got Or i > 2


            Else
                got = True
            End If

            If got Then
                i = 0
                got = False
                Do
                    retval = ReWrTECDataBlock(tecdatablocktx, tecdatablockrx)
                    If retval = "Y" Then
                        got = True
                    Else
                        TECFlushData()
                        i = CByte(i + 1)
                    End If
                Loop Until got Or i > 2
            End If

            If got Then

                If tecdatablockrx.presser = "O" Then
                    Presser_Status = 1
                Else
                    Presser_Status = 0
                End If
                'check in limits;
                TECerrstr = ""
                ' Each probe outside -10..130 sets bit i of TECtemperr and adds its value to
                ' TECerrstr. For example, bad probes 0 and 3 give 1 + 8 = 9 and text such as
                ' "-12.0,131.5".
                For i = 0 To 5
                    If tecdatablockrx.temp(i) < -10 Or tecdatablockrx.temp(i) > 130 Then    'changed limit from -30 5th Sep 11
                        TECtemperr += CInt(2 ^ i)
                        If TECerrstr <> "" Then TECerrstr &= ","
                        TECerrstr &= tecdatablockrx.temp(i).ToString("0.0")
                    End If
                Next
                ' Raw block temperatures 0 to 5 land in slots 0, 1, 5, 6, 2 and 3; slot 4 is
                ' filled from the prism after the loop.
                tempdegcunscaled(TPPRISM) = tecdatablockrx.temp(0)
                tempdegcunscaled(TPEXTAMB) = tecdatablockrx.temp(1)
                tempdegcunscaled(TPPCONT) = tecdatablockrx.temp(2)
                tempdegcunscaled(TPPHOT) = tecdatablockrx.temp(3)
                tempdegcunscaled(TPSPARE1) = tecdatablockrx.temp(4)
                tempdegcunscaled(TPSPARE2) = tecdatablockrx.temp(5)
                ' SensorNo maps each slot back to its raw block index (slot 5 to 2, 6 to 3, 2 to
                ' 4, 3 to 5), so each probe uses its own calibration. Slot 4 keeps the SensorNo
                ' from the previous iteration, which is 5.
                For i = 0 To 6
                    If i <> 4 Then
                        If i = 0 Then
                            SensorNo = 0
                        ElseIf i = 1 Then
                            SensorNo = 1
                        ElseIf i = 5 Then
                            SensorNo = 2
                        ElseIf i = 6 Then
                            SensorNo = 3
                        ElseIf i = 2 Then
                            SensorNo = 4
                        ElseIf i = 3 Then
                            SensorNo = 5
                        End If
                    End If
                    'Read TEC sensor temperature in Deg C before any adjustments
                    'Set the hardware caibration data so temp returned is in Deg C
                    'Get the individual sensor calibration data
                    'temprt are values from Tec Stamp and read in Ohms must be converted to Deg C by calculations involving coefficients for the specific probe
                    temprt(i) = CSng(convertdegctoohm(tempdegcunscaled(i), tecsensorcalib(SensorNo).A, tecsensorcalib(SensorNo).B, tecsensorcalib(SensorNo).C, tecsensorcalib(SensorNo).Ro))
                    'Apply scaling
                    If i < 4 Then
                        ' A scale factor of 20000 gives a multiplier of 1, 0 gives 0.95 and 10000
                        ' gives 0.975; only slots 0 to 3 are scaled. The temperature is converted
                        ' to ohms, scaled and converted back, so with factor 20000 tempdegc equals
                        ' the raw reading.
                        temprt(i) = CSng((tempconsts.scalefactor(i) * ((1 - 0.95) / 20000) + 0.95) * temprt(i))
                    End If

                    tempdegc(i) = CSng(convertohmtodegc(temprt(i), tecsensorcalib(SensorNo).A, tecsensorcalib(SensorNo).B, tecsensorcalib(SensorNo).C, tecsensorcalib(SensorNo).Ro))

                Next
                ' TPCOMBIN is a straight copy of the prism, overwriting whatever slot 4 got in the
                ' loop.
                tempdegc(TPCOMBIN) = tempdegc(TPPRISM)
                temprt(TPCOMBIN) = temprt(TPPRISM)
                vout = tecdatablockrx.volt(TEC_VOLT_VOUT)
                voutmon = tecdatablockrx.volt(TEC_VOLT_VOUTMON)

            Else
                ' 128 marks a comms failure, separate from probe bits 1 to 32; calcstatus reports
                ' it as errorcomms.
                TECtemperr = 128     'set error in comms

            End If

        End Function

        ''' <summary>
        ''' Appends one CSV row per pass to an hourly file under Temperature Control\year\month\day,
        ''' creating folders as needed and writing the header only when the file is new. Opening is
        ''' tried four times, 333 ms apart. Any other exception skips the row.
        ''' </summary>
        Private Sub recordtempdatatocard()
            Dim headertxt As Boolean = True
            Dim logtext As String
            Dim directory As String = "\SDMemory\ADP400\User\Logs"
            Dim dt As DateTime = Now
            Dim writecurrfilepath As String
            Dim logfilecurrent As System.IO.StreamWriter
            Dim numofwrites As Integer

            Try

                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                directory &= "\Temperature Control"
                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                directory &= "\" & dt.ToString("yyyy")
                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                directory &= "\" & dt.ToString("MM")
                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                directory &= "\" & dt.ToString("dd")
                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                ' The file name carries the date and hour, so one file holds one hour of rows.
                writecurrfilepath = directory & "\" & dt.ToString("yyyyMMddHH") & " TempControl.csv"
                If System.IO.File.Exists(writecurrfilepath) Then
                    headertxt = False
                End If

                logfilecurrent = Nothing
                numofwrites = 4

                Do
                    Try

                        logfilecurrent = New System.IO.StreamWriter(writecurrfilepath, True)
                    Catch ex As Exception
                        numofwrites -= 1
                        If numofwrites > 0 Then
                            System.Threading.Thread.Sleep(333)
                        End If
                    End Try
                Loop Until logfilecurrent IsNot Nothing Or numofwrites <= 0
                If (logfilecurrent Is Nothing) Then
                    syslog.add(classsyslog.types.err, "Unable to write to file " & writecurrfilepath & ".")
                Else

                    If headertxt = True Then
                        logfilecurrent.WriteLine("Time,TPPRISM,TPEXTAMB,TPPCONT,TPPHOT,TPSPARE1,TPSPARE2,TEMPPOL,status,taim,vout,voutmon,fanspeed,fanmaxspeed,tecadjust,tempaverage")

                    End If

                    logtext = Now.ToString("dd/MM/yy HH:mm:ss") & ","

                    ' Columns follow the header: slots 0, 1, 5, 6, 2 and 3 are the prism, external
                    ' ambient, PCONT, hot side, spare 1 and spare 2.
                    logtext &= tempdegc(0).ToString("0.00") & ","
                    logtext &= tempdegc(1).ToString & ","
                    logtext &= tempdegc(5).ToString & ","
                    logtext &= tempdegc(6).ToString & ","
                    logtext &= tempdegc(2).ToString & ","
                    logtext &= tempdegc(3).ToString & ","
                    logtext &= polsensor.pol.temps(2).ToString & ","

                    logtext &= (status).ToString & ","
                    logtext &= taim.ToString & ","
                    logtext &= vout.ToString & ","
                    logtext &= voutmon.ToString & ","
                    ' The fanspeed column is peltierfanmaxspeed, and fanmaxspeed is the service
                    ' limit.
                    logtext &= tec.peltierfanmaxspeed.ToString & ","

                    logtext &= config.service.fanmaxspeed.ToString & ","
                    logtext &= config.service.tecadjust.ToString & ","

                    logtext &= tec.teccontrol.tempaverage.ToString

                    logfilecurrent.WriteLine(logtext)
                    logfilecurrent.Close()

                End If
            Catch ex As Exception

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Probe coefficients for convertdegctoohm and convertohmtodegc; the defaults give 100 ohms at
    ''' 0 degrees.
    ''' </summary>
    Public Class classTECSensorCalibBlock
        'temp sensors in pill
        Public A As Double = 0.003908        'Prism,pcont,Thot
        Public B As Double = -0.0000005775     'ie 3 x probe types
        Public C As Double = 0.0
        Public Ro As Double = 100.0
    End Class

    Public Class classtempconsts
        Public Sub New()
            ' 20000 is the neutral value that leaves resistance unscaled in collectdata.
            Me.scalefactor = New Integer(3) {20000, 20000, 20000, 20000}


        End Sub
        Public scalefactor() As Integer
        '4 constants all 20000 initially, used to scale the temp ohm for temp sensors 0-3. Usually correct to 20000

        Public Sub initialise()
            ' Resets all four factors to neutral and writes them to the database.
            For i As Integer = 0 To 3
                Me.scalefactor(i) = 20000
            Next i
            Me.save()


        End Sub

        ''' <summary>
        ''' Reads keys temp_scalefactor_0 to temp_scalefactor_3 from the sensor database. retval
        ''' starts nonzero; once a read returns 0, no further keys are read, and the entries not
        ''' loaded keep their values. It returns the last read's result.
        ''' </summary>
        Public Function load() As Integer 'retval
            Dim retval As Integer = -1
            Dim readvalue As String = ""
            Dim readvalues(50, 3) As String

            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<SENSOR_DB_PASSWORD>")
            For i As Byte = 0 To 3
                If retval <> 0 Then retval = SQL.Get_Text_Generic("value", "config", _
                          "lookup='temp_scalefactor_" & Chr(48 + i) & "'", readvalue)
                If retval <> 0 Then
                    scalefactor(i) = CInt(Convert.ToSingle(readvalue))
                End If
            Next
            SQL.DB_Open(False, "", "")
            Return retval
        End Function

        ''' <summary>
        ''' Writes the four factors under the same keys, stopping after the first write that returns
        ''' 0.
        ''' </summary>
        Public Function save() As Integer
            Dim retval As Integer = -1
            SQL.DB_Open(True, "\SDMemory\ADP400\Databases\sensor.sdf", "<SENSOR_DB_PASSWORD>")
            For i As Byte = 0 To 3
                If retval <> 0 Then
                    retval = SQL.Set_Text_Generic("value", "config", "lookup='temp_scalefactor_" & _
                      Chr(48 + i) & "'", scalefactor(i).ToString)
                End If
            Next
            SQL.DB_Open(False, "", "")
            Return retval
        End Function

    End Class

    Public Class classtecdatablocktx
        Public aimtemp As Single
        Public fanpower As Byte
    End Class

    ''' <summary>
    ''' Parsed data block. temp and updated have seven entries and volt three; the reply fills six
    ''' temperatures and two voltages. copy, clear, add and divide support averaging several blocks.
    ''' </summary>
    Public Class classtecdatablockrx
        Public Sub New()
            ReDim Me.temp(6)
            ReDim Me.updated(6)
            ReDim Me.volt(2)
        End Sub
        Public errorno As Byte
        Public temp() As Single
        Public updated() As Byte
        Public pcbtemp As Integer
        Public volt() As Single
        Public presser As Char


        Public Sub copy(ByRef source As classtecdatablockrx)
            If Not source Is Nothing Then
                errorno = source.errorno
                For i As Integer = 0 To 6
                    temp(i) = source.temp(i)
                    updated(i) = source.updated(i)
                Next
                pcbtemp = source.pcbtemp
                volt(0) = source.volt(0)
                volt(1) = source.volt(1)
                presser = source.presser
            End If

        End Sub


        ''' <summary>
        ''' Zeroes the accumulating fields before calls to add; errorno and presser are left as they
        ''' are.
        ''' </summary>
        Public Sub clear()
            For i As Integer = 0 To 6
                temp(i) = Nothing
                updated(i) = Nothing
            Next
            pcbtemp = Nothing
            volt(0) = Nothing
            volt(1) = Nothing

        End Sub

        ''' <summary>
        ''' Adds another block's values in place; follow with divide(n) to get the mean.
        ''' </summary>
        Public Sub add(ByRef source As classtecdatablockrx)
            For i As Integer = 0 To 6
                temp(i) += source.temp(i)
            Next
            pcbtemp += source.pcbtemp
            volt(0) += source.volt(0)
            volt(1) += source.volt(1)

        End Sub

        ''' <summary>
        ''' n must be nonzero. pcbtemp is rounded by CInt, so 75 divided by 2 gives 38 (halves round
        ''' to even).
        ''' </summary>
        Public Sub divide(ByVal n As Integer)
            For i As Integer = 0 To 6
                temp(i) = temp(i) / n
            Next
            pcbtemp = CInt(pcbtemp / n)
            volt(0) = volt(0) / n
            volt(1) = volt(1) / n

        End Sub

        ''' <summary>
        ''' Comma-separated: error number, seven temp/updated pairs, pcbtemp, two voltages and the
        ''' presser character.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim msg As String = ""
            msg = errorno.ToString & ","
            For i As Integer = 0 To 6
                msg &= temp(i).ToString & ","
                msg &= updated(i).ToString & ","
            Next
            msg &= pcbtemp.ToString & ","
            msg &= volt(0).ToString & ","
            msg &= volt(1).ToString & ","
            msg &= presser
            Return msg
        End Function

    End Class

    Public Class classpeltier

        Public Enum enumdirection
            towards
            away
        End Enum
        Public Enum enumheatcool
            cool
            heat
        End Enum

        ''' <summary>
        ''' Aim temperature that collectdata copies into tecdatablocktx.aimtemp on each pass.
        ''' </summary>
        Public taim As Single

        ''' <summary>
        ''' Rows 0 and 1 hold PCONT and prism readings, newest in column 0; managepeltier uses
        ''' columns 0 to 59.
        ''' </summary>
        Public prevsamples(3, 60) As Single
        Public prevcount As Integer 'worked out by looking out the most recent previous responses and seeing in how many of them the functions maxmin equals the others
        Public accuracylimit As Single = 0.05


        ''' <summary>
        ''' The low two bits hold cooling (1) or heating (2) from peltierinitset; managepeltier sets
        ''' 4 while unsettled and clears the low three bits once settled.
        ''' </summary>
        Public status As Byte
        Public boardtype As Byte

        Public direction As enumdirection 'direction of change in current
        Public heatcool As enumheatcool

    End Class


    ''' <summary>
    ''' Open-loop heating test on its own background thread: power off for two minutes, then fixed
    ''' power 100 until PCONT exceeds 50 or a minute passes, logging every second.
    ''' </summary>
    Public Class classtectest
        Enum statuses As Byte
            idle = 0
            poweroff = 1
            fullheating = 2
            finished = 3
        End Enum

        Public running As Boolean
        Public updating As Boolean
        Public pause As Boolean
        Public finish As Boolean
        Public starttimedate As DateTime
        Public tempaverage As Integer = 1 'The most recent sample of data takes up 1 spot, therefore 2 makes an average of the last 2 samples one of which is the most recent.
        'probe temps read on the physical scale rather adjusted to the digital ohms for the temp with trimming offset in the case of some probes; median and 4 back
        Public temprt(7) As Single
        'physical temperature calculated e.g. prisms 1009.2 ohms = 25.5 degC
        Public tempdegcunscaled(7) As Single
        'prism median (but since all data multiplied together, average value)
        Public tempdegc(8) As Single
        'fan v.out
        Public vout As Single
        'fan vout monitor
        Public voutmon As Single
        Public fanspeed As Integer

        Public taim As Single
        'thotlimit temperature which the system can get to before peltier shuts down
        Public thotlimit As Single
        Public timerInStabTol As New Stopwatch
        Public swInTick As New Stopwatch
        Public status As classtectest.statuses = classtectest.statuses.idle


        ''' <summary>
        ''' Resets the state and timestamps the run; the log file name comes from starttimedate, so
        ''' each run gets its own file.
        ''' </summary>
        Public Sub start()

            Dim coreworker As Thread
            finish = False
            status = classtectest.statuses.idle
            starttimedate = Now
            coreworker = New Thread(AddressOf ThreadTaskTECTest)

            coreworker.IsBackground = True
            coreworker.Start()

        End Sub


        ''' <summary>
        ''' One pass per second: advances the state machine, reads the controller and logs. Leaving
        ''' the loop, through finish or by reaching finished, returns power to the controller with
        ''' 'P'.
        ''' </summary>
        Private Sub ThreadTaskTECTest()
            Static Dim peltierpoweredon As Boolean = False
            Dim timer1 As New Stopwatch
            Dim timer2 As New Stopwatch
            Dim tmp As Single

            timer1.Reset()
            running = True ' read by core


            Do
                timer1.Reset()
                timer1.Start()

                ' Idle: zero power and full fan, then the two-minute off period starts.
                If status = classtectest.statuses.idle Then
                    tmp = 0
                    SendTECPeltPowerFixed(tmp)
                    tec.tecdatablocktx.fanpower = 100
                    status = classtectest.statuses.poweroff
                    timer2.Reset()
                    timer2.Start()
                ElseIf status = classtectest.statuses.poweroff And timer2.Elapsed.TotalMinutes > 2 Then
                    'power off for 2 minutes
                    tmp = 100
                    ' Fixed power of 100 after two minutes off.
                    SendTECPeltPowerFixed(tmp)
                    status = classtectest.statuses.fullheating
                    timer2.Reset()
                    timer2.Start()
                ElseIf status = statuses.fullheating Then
                    'heat up either to 50C or timeout 1 minute
                    If tempdegc(TPPCONT) > 50 Or timer2.Elapsed.TotalSeconds > 60 Then
                        ' Heating stops when PCONT exceeds 50 or after 60 s.
                        tmp = 0
                        SendTECPeltPowerFixed(tmp)
                        status = classtectest.statuses.finished
                    End If
                End If
                ' Data is read after the state step, so the PCONT test above uses the previous
                ' second's reading.
                collectdata()
                recordtempdatatocard()
                'wait for rest of sampleing time or exit
                Do While timer1.ElapsedMilliseconds < 1000 And Not finish
                    System.Threading.Thread.Sleep(50)
                Loop

            Loop While Not (finish Or status = statuses.finished)
            SendTECPeltPowerAuto()
            running = False

        End Sub

        ''' <summary>
        ''' Single-attempt form of the control collector, with probe limits of -30..130. After a
        ''' failed exchange it flushes, reads the version and pauses. A failed read keeps the
        ''' previous temperatures but still refreshes slot 4 and the voltages.
        ''' </summary>
        Public Function collectdata() As Boolean
            Static Dim prevthotlimitoffset As Single = 0
            Dim retval As Char
            Dim i As Byte, SensorNo As Byte

            TECtemperr = 0

            'check the temp hot limit hasnt changed
            If thotlimitoffset <> prevthotlimitoffset Then
                ' The offset is sent once per pass; on failure the stored value is left unchanged,
                ' so the next pass tries again.
                retval = SendTECTHot(thotlimitoffset)
                System.Threading.Thread.Sleep(100)
                If retval = "Y" Then
                    prevthotlimitoffset = thotlimitoffset
                Else
                    retval = ReadTECVersion(PsuVer)
                End If
            End If
            tecdatablocktx.aimtemp = tec.peltier.taim
            Dim timer1 As New Stopwatch
            timer1.Start()
            retval = ReWrTECDataBlock(tecdatablocktx, tecdatablockrx)
            System.Threading.Thread.Sleep(100)
            If retval <> "Y" Then
                TECFlushData()
                i = 0
                retval = ReadTECVersion(PsuVer)
                DozeMS(20)
            End If

            If retval = "Y" Then

                If tecdatablockrx.presser = "O" Then
                    Presser_Status = 1
                Else
                    Presser_Status = 0
                End If

                'check in limits;
                TECerrstr = ""
                For i = 0 To 5
                    If tecdatablockrx.temp(i) < -30 Or tecdatablockrx.temp(i) > 130 Then
                        TECtemperr += CInt(2 ^ i)
                        If TECerrstr <> "" Then TECerrstr &= ","
                        TECerrstr &= tecdatablockrx.temp(i).ToString("0.0")
                    End If
                Next
            Else
                TECtemperr = 128         'set error in comms
            End If

            If retval = "Y" Then
                tempdegcunscaled(TPPRISM) = tecdatablockrx.temp(0)
                tempdegcunscaled(TPEXTAMB) = tecdatablockrx.temp(1)
                tempdegcunscaled(TPPCONT) = tecdatablockrx.temp(2)
                tempdegcunscaled(TPPHOT) = tecdatablockrx.temp(3)
                tempdegcunscaled(TPSPARE1) = tecdatablockrx.temp(4)
                tempdegcunscaled(TPSPARE2) = tecdatablockrx.temp(5)
                For i = 0 To 6
                    If i <> 4 Then
                        If i = 0 Then
                            SensorNo = 0
                        ElseIf i = 1 Then
                            SensorNo = 1
                        ElseIf i = 5 Then
                            SensorNo = 2
                        ElseIf i = 6 Then
                            SensorNo = 3
                        ElseIf i = 2 Then
                            SensorNo = 4
                        ElseIf i = 3 Then
                            SensorNo = 5
                        End If
                    End If
                    'Read TEC sensor temperature in Deg C before any adjustments
                    'Set the hardware caibration data so temp returned is in Deg C
                    'Get the individual sensor calibration data
                    'temprt are values from Tec Stamp and read in Ohms must be converted to Deg C by calculations involving coefficients for the specific probe
                    temprt(i) = CSng(convertdegctoohm(tempdegcunscaled(i), tecsensorcalib(SensorNo).A, tecsensorcalib(SensorNo).B, tecsensorcalib(SensorNo).C, tecsensorcalib(SensorNo).Ro))
                    'Apply scaling
                    If i < 4 Then
                        temprt(i) = CSng((tempconsts.scalefactor(i) * ((1 - 0.95) / 20000) + 0.95) * temprt(i))
                    End If

                    tempdegc(i) = CSng(convertohmtodegc(temprt(i), tecsensorcalib(SensorNo).A, tecsensorcalib(SensorNo).B, tecsensorcalib(SensorNo).C, tecsensorcalib(SensorNo).Ro))

                Next
            End If

            tempdegc(TPCOMBIN) = tempdegc(TPPRISM)
            temprt(TPCOMBIN) = temprt(TPPRISM)
            vout = tecdatablockrx.volt(TEC_VOLT_VOUT)
            voutmon = tecdatablockrx.volt(TEC_VOLT_VOUTMON)

        End Function

        ''' <summary>
        ''' Like the control log, but under Temperature Test, with one file per run named by the
        ''' start time to the second and fewer columns.
        ''' </summary>
        Private Sub recordtempdatatocard()
            Dim headertxt As Boolean = True
            Dim logtext As String
            Dim directory As String = "\SDMemory\ADP400\User\Logs"
            Dim dt As DateTime = starttimedate
            Dim writecurrfilepath As String
            Dim logfilecurrent As System.IO.StreamWriter
            Dim numofwrites As Integer

            Try

                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                directory &= "\Temperature Test"
                If Not System.IO.Directory.Exists(directory) Then
                    System.IO.Directory.CreateDirectory(directory)
                End If
                writecurrfilepath = directory & "\" & dt.ToString("yyyyMMddHHmmss") & " TempTest.csv"
                If System.IO.File.Exists(writecurrfilepath) Then
                    headertxt = False
                End If

                logfilecurrent = Nothing
                numofwrites = 4

                Do
                    Try

                        logfilecurrent = New System.IO.StreamWriter(writecurrfilepath, True)
                    Catch ex As Exception
                        numofwrites -= 1
                        If numofwrites > 0 Then
                            System.Threading.Thread.Sleep(333)
                        End If
                    End Try
                Loop Until logfilecurrent IsNot Nothing Or numofwrites <= 0
                If (logfilecurrent Is Nothing) Then
                    syslog.add(classsyslog.types.err, "Unable to write to file " & writecurrfilepath & ".")
                Else

                    If headertxt = True Then
                        logfilecurrent.WriteLine("Time,TPPRISM,TPEXTAMB,TPPCONT,TPPHOT,TPSPARE1,TPSPARE2,status,vout,voutmon")

                    End If

                    logtext = Now.ToString("dd/MM/yy HH:mm:ss") & ","

                    logtext &= tempdegc(0).ToString("0.00") & ","
                    logtext &= tempdegc(1).ToString & ","
                    logtext &= tempdegc(5).ToString & ","
                    logtext &= tempdegc(6).ToString & ","
                    logtext &= tempdegc(2).ToString & ","
                    logtext &= tempdegc(3).ToString & ","

                    logtext &= status.ToString & ","
                    logtext &= vout.ToString & ","
                    logtext &= voutmon.ToString

                    logfilecurrent.WriteLine(logtext)
                    logfilecurrent.Close()

                End If
            Catch ex As Exception

            End Try
        End Sub
    End Class

End Module
