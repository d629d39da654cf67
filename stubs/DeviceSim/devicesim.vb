' Serial device simulator standing in for the instrument's hardware: the polarimeter sensor
' (COM3), the Peltier controller (COM1) and the RFID reader (COM4), each a pseudo-terminal
' linked in the program's working directory.
'   mono DeviceSim.exe [directory]        (default /SDMemory/ADP400)
' Commands, one a line, on stdin or written to <directory>/devicesim.ctl:
'   rotation <degrees>   the sample's optical rotation (a new sample)
'   tag <10 characters>  presents an RFID tag
'   quit                 removes the links and ends
' The sensor's serial number and calibration and the controller's stored values are kept in
' <directory>/devicesim.state.
Imports System.Globalization

Module devicesim

    Private sensor As classsensor
    Private rfid As classrfid
    Private ports As New List(Of classpty)

    Private Sub command(ByVal line As String)
        Dim words() As String = line.Trim.Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Try
            Select Case words(0).ToLowerInvariant
                Case "rotation"
                    sensor.setrotation(Double.Parse(words(1), CultureInfo.InvariantCulture))
                Case "tag"
                    rfid.presenttag(words(1).Trim)
                Case "quit"
                    For Each p As classpty In ports
                        p.removelink()
                    Next
                    Environment.Exit(0)
                Case Else
                    Console.Error.WriteLine("DeviceSim: unknown command: " & line)
                    Return
            End Select
        Catch ex As Exception
            Console.Error.WriteLine("DeviceSim: bad command: " & line)
            Return
        End Try
        Console.WriteLine("DeviceSim: " & line.Trim)
    End Sub

    Private Sub start(ByVal work As Threading.ThreadStart)
        Dim t As New Threading.Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Sub Main(ByVal args() As String)
        Dim dir As String = If(args.Length > 0, args(0), "/SDMemory/ADP400")
        IO.Directory.CreateDirectory(dir)
        Dim nv As New classstate(IO.Path.Combine(dir, "devicesim.state"))

        Dim compol As New classpty(IO.Path.Combine(dir, "COM3"))
        Dim comtec As New classpty(IO.Path.Combine(dir, "COM1"))
        Dim comrfid As New classpty(IO.Path.Combine(dir, "COM4"))
        ports.AddRange({compol, comtec, comrfid})
        Dim peltier As New classpeltier(comtec, nv)
        sensor = New classsensor(compol, nv, peltier)
        rfid = New classrfid(comrfid)
        start(AddressOf sensor.run)
        start(AddressOf peltier.run)

        For Each p As classpty In ports
            Console.WriteLine("DeviceSim: " & p.linkpath & " -> " & p.slavename)
        Next
        Console.WriteLine("DeviceSim: ready")

        start(Sub()
                  Dim line As String = Console.ReadLine()
                  While line IsNot Nothing
                      command(line)
                      line = Console.ReadLine()
                  End While
              End Sub)

        Dim ctl As String = IO.Path.Combine(dir, "devicesim.ctl")
        Do
            Threading.Thread.Sleep(200)
            If IO.File.Exists(ctl) Then
                Dim lines() As String = IO.File.ReadAllLines(ctl)
                IO.File.Delete(ctl)
                For Each line As String In lines
                    command(line)
                Next
            End If
        Loop
    End Sub

End Module
