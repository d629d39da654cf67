' Stand-in for the Peltier (TEC) controller board on COM1 (19200 8N1): framed commands
' 00 00 <command> <checksum> 00, replies <status> <payload> <checksum> 00 (checksum = FF XOR
' every byte). The block follows the aim temperature the program sends; the sample (prism)
' follows the block.
Imports System.Globalization
Imports System.Text

Public Class classpeltier

    Private port As classpty
    Private nv As classstate
    Private Const ambient As Double = 22
    Private aim As Double = ambient
    Private auto As Boolean = False
    Private power As Double = 0
    Private controller As Double = ambient
    Private prism As Double = ambient
    ' The model's own time, which setting the board's clock (stubs/device) does not move.
    Private sincelast As Stopwatch = Stopwatch.StartNew()

    Public Sub New(ByVal port As classpty, ByVal nv As classstate)
        Me.port = port
        Me.nv = nv
    End Sub

    ''' <summary>The sample's temperature, as the sensor's probe reads it.</summary>
    Public ReadOnly Property prismtemp As Double
        Get
            SyncLock Me
                update()
                Return prism
            End SyncLock
        End Get
    End Property

    ' The block goes to the aim (time constant 5 s) while the controller's own PID runs (P),
    ' else to what the fixed power gives; the prism follows the block (60 s: with a much faster
    ' prism the program's outer loop, which corrects the aim from the prism's trend, oscillates).
    Private Sub update()
        Dim dt As Double = sincelast.Elapsed.TotalSeconds
        sincelast.Restart()
        Dim target As Double = If(auto, aim, ambient + power * 0.3)
        controller += (target - controller) * (1 - Math.Exp(-dt / 5))
        prism += (controller - prism) * (1 - Math.Exp(-dt / 60))
    End Sub

    Private Shared Function f(ByVal value As Double, ByVal format As String) As String
        Return value.ToString(format, CultureInfo.InvariantCulture)
    End Function

    Private Function datablock() As String
        Dim vout As Double = Math.Max(-1, Math.Min(1, 0.1 * (aim - controller)))
        Dim volts As String = If(vout >= 0, f(vout, "0.000"), f(vout, "0.00"))
        Dim temps() As Double = {prism, ambient, controller, ambient + 5 * Math.Abs(vout), 25, 25}
        Dim s As New StringBuilder("00")
        For Each t As Double In temps
            s.Append(",Y" & f(t, "+000.000;-000.000"))
        Next
        s.Append(",0035," & volts & "," & volts & ",C")
        Return s.ToString
    End Function

    ' PID values the program expects at 0xE0, 0xE8 and 0xF0, so it need not rewrite them.
    Private Function nvread(ByVal address As String, ByVal count As Integer) As String
        Dim defaults As New Dictionary(Of String, String) From {{"00E0", "075.0000"}, {"00E8", "000.1000"}, {"00F0", "000.5000"}}
        Dim text As String = If(defaults.ContainsKey(address), defaults(address), "")
        Dim hex As String = nv.text("tec." & address, "")
        If hex = "" Then
            For Each c As Char In text.PadRight(count, "0"c).Substring(0, count)
                hex &= AscW(c).ToString("X2")
            Next
        End If
        Return hex
    End Function

    Private Function answer(ByVal command As String) As String
        Dim value As Double
        SyncLock Me
            update()
            Select Case command.Substring(0, 1)
                Case "X"
                    Return "SIMTEC-01-02"
                Case "Z"
                    Double.TryParse(command.Substring(1, 8), NumberStyles.Float, CultureInfo.InvariantCulture, aim)
                    Return datablock()
                Case "P"
                    auto = True
                Case "N"
                    Double.TryParse(command.Substring(1), NumberStyles.Float, CultureInfo.InvariantCulture, value)
                    auto = False
                    power = value
                Case "A"
                    auto = False
                    power = 0
                Case "S"
                    Return nvread(command.Substring(1, 4), Convert.ToInt32(command.Substring(6, 2), 16))
                Case "T"
                    Dim parts() As String = command.Substring(1).Split(","c)
                    nv.settext("tec." & parts(0), parts(2))
                    nv.save()
                    Return parts(2)
            End Select
        End SyncLock
        Return ""
    End Function

    Public Sub run()
        Do
            Dim frame As New List(Of Byte)
            Dim b As Byte
            Do
                b = port.readbyte()
                If b <> 0 Then frame.Add(b)
            Loop Until b = 0 And frame.Count > 0
            ' The last byte is the checksum.
            Dim command As String = Encoding.ASCII.GetString(frame.ToArray, 0, frame.Count - 1)
            If command = "" Then Continue Do
            Dim reply As New List(Of Byte)(Encoding.ASCII.GetBytes("Y" & answer(command)))
            Dim chk As Byte = &HFF
            For Each r As Byte In reply
                chk = chk Xor r
            Next
            reply.Add(chk)
            reply.Add(0)
            port.writebytes(reply.ToArray)
        Loop
    End Sub

End Class
