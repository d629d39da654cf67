' Stand-in for the polarimeter sensor board on COM3 (19200 8N1): answers its single-byte
' commands (and ESC-prefixed ones) with CR LF-ended lines, with readings computed from the
' sample's optical rotation. Serial number and calibration live in the state file.
Imports System.Globalization

Public Class classsensor

    Private Const ESC As Byte = 27
    Private Const ENQ As Byte = 5
    Private Const ACK As Byte = 6
    Private Const NAK As Byte = 21

    Private port As classpty
    Private nv As classstate
    Private peltier As classpeltier
    Private ison As Boolean = False
    Private zero As Double = 0
    Private polbuf As Integer = 0
    Private av As Integer = 6
    Public rotation As Double = 0

    Public Sub New(ByVal port As classpty, ByVal nv As classstate, ByVal peltier As classpeltier)
        Me.port = port
        Me.nv = nv
        Me.peltier = peltier
    End Sub

    ''' <summary>A new sample: the averaging buffer starts again from its first reading.</summary>
    Public Sub setrotation(ByVal degrees As Double)
        rotation = degrees
        polbuf = 0
    End Sub

    Private Shared Function f(ByVal value As Double, ByVal format As String) As String
        Return value.ToString(format, CultureInfo.InvariantCulture)
    End Function

    Private Function reading() As String
        Dim t0 As String = f(peltier.prismtemp, "0.00")
        If Not ison Then Return String.Join(",", {"0", "0", "0", "0", "0", "0", "0", "0", "0", "0", "0", "0", t0, "30.00"})
        If polbuf < av Then polbuf += 1
        Dim phase As String = f(rotation - zero, "0.00000")
        Return String.Join(",", {phase, phase, "1000.0", "2.500", f(nv.number("vledsp", 2.5), "0.0000"), polbuf.ToString,
                                 "-3.00", "0.400", "0.000", "0.100", "0.0", "5.0", t0, "30.00"})
    End Function

    Private Sub info()
        port.writeline("serial," & nv.text("serial", "PA12345"))
        port.writeline("version," & nv.text("version", "SIM1.00"))
        port.writeline("pcb," & nv.text("pcb", "1"))
        port.writeline("mainpcbvers," & nv.text("mainpcbvers", "1"))
        port.writeline("build,1")
        port.writeline("detector," & nv.text("detector", "1"))
        port.writeline("probeconst," & nv.text("probeconst", "20000"))
        port.writeline("probetype," & nv.text("probetype", "1"))
        port.writeline("probevariant," & nv.text("probevariant", "0"))
        For Each name As String In {"spancu", "spanfc", "vledsp", "vledspfc", "wavconst"}
            port.writeline(name & "," & nv.text(name, If(name.StartsWith("span"), "1", If(name = "wavconst", "0", "2.5"))))
        Next
    End Sub

    Public Sub run()
        Do
            Dim b As Byte = port.readbyte()
            Select Case b
                Case AscW("S"c)
                    Select Case ChrW(port.readbyte())
                        Case "?"c : port.writeline(If(ison, "status=on", "status=off"))
                        Case "1"c : port.writeline("waking up...")
                        Case "0"c : ison = False : polbuf = 0 : port.writeline("waiting...")
                    End Select
                Case ENQ
                    ison = True
                    port.writebytes({ACK, 13, 10})
                Case AscW("R"c)
                    port.writeline(reading())
                Case AscW("I"c)
                    info()
                Case AscW("Z"c)
                    ' The low-level zero zeroes the sensor's own output.
                    zero = rotation
                    port.writeline("zeroed")
                Case AscW("A"c)
                    port.writeline("response?")
                    Integer.TryParse(port.readuntil(13), av)
                    port.writeline("response=" & av)
                Case AscW("d"c)
                    port.writeline("calibration?")
                    Dim names() As String = {"spancu", "spanfc", "vledsp", "vledspfc", "wavconst"}
                    For i As Integer = 0 To 4
                        Dim value As String = port.readuntil(10)
                        nv.setnumber(names(i), Double.Parse(value, CultureInfo.InvariantCulture))
                        port.writeline(names(i) & "=" & value)
                        If i < 4 Then port.writeline("next?")
                    Next
                Case NAK
                    nv.save()
                    port.writeline("saved")
                Case AscW("N"c)
                    port.writeline("O.K")
                Case ESC
                    escape(ChrW(port.readbyte()))
            End Select
        Loop
    End Sub

    Private Sub escape(ByVal c As Char)
        Select Case c
            Case "Z"c
                port.writeline("zeroed")
            Case "N"c
                port.writeline("serial number?")
                nv.settext("serial", "PA" & port.readchars(5))
                port.writeline("serialno=" & nv.text("serial", ""))
            Case "L"c
                port.writeline("ledcurrent=" & nv.text("ledcurrent", "100"))
                port.writeline("led mode")
            Case "p"c
                port.writeline("probe?")
                port.readbyte()
                port.writeline("probeconst=" & nv.text("probeconst", "20000"))
            Case "A"c
                port.writeline("led auto")
                Dim aim As String = port.readuntil(10)
                For i As Integer = 1 To 32
                    Threading.Thread.Sleep(100)
                    port.writetext(".")
                Next
                port.writetext(vbCrLf)
                port.writeline("absod=" & aim)
                port.writeline("ledcurrent=" & nv.text("ledcurrent", "100"))
        End Select
    End Sub

End Class
