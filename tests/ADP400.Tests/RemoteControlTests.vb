' Remote control over the network: home answers a client on its TCP port (Telnet, 23) with the commands it
' answers on the serial and USB links.

Public Class RemoteControlTests

    ' A client that sends each command once the answer to the one before has come, as a terminal user does.
    Private Shared Sub Converse(ByVal commands() As String, ByVal answers As List(Of String))
        Dim server = CType(tcpserver.LocalEndpoint, Net.IPEndPoint)
        Using client As New Net.Sockets.TcpClient(server.Address.ToString, server.Port)
            client.ReceiveTimeout = 10000
            Dim reader As New IO.StreamReader(client.GetStream(), Text.Encoding.ASCII)
            For Each command As String In commands
                Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(command)
                client.GetStream().Write(bytes, 0, bytes.Length)
                answers.Add(reader.ReadLine())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ClientReadsTheReadingAndZeroes()
        Dim answers As New List(Of String)
        HomeTests.OnHome(Sub(home, sim)
                             sim.Send("rotation 8.5")
                             HomeTests.WaitFor(Function() Math.Abs(optics.result.reading - 8.5) < 0.001)
                             ' What home's one-second tick does with Network Comms on and a network up.
                             Assert.True(home.TCPServerStart())
                             Try
                                 Dim client = Task.Run(Sub() Converse({vbCr, "C", "Z", vbCr, Chr(4)}, answers))
                                 HomeTests.WaitFor(Function() client.IsCompleted)
                             Finally
                                 home.TCPServerStop()
                             End Try
                         End Sub)
        Assert.StartsWith("8.50 ", answers(0).Trim())
        Assert.Equal({"Calibrate(Z/S)=?", "Zeroed"}, answers.GetRange(1, 2))
        Assert.StartsWith("0.00 ", answers(3).Trim())
        Assert.Equal("Closing.", answers(4))
    End Sub

    ' A profile pick (P, C) with no number is refused and home keeps its method and goes on answering.
    <Fact>
    Public Sub ProfilePickWithoutANumberIsRefused()
        Dim answers As New List(Of String)
        Dim selected As Integer
        HomeTests.OnHome(Sub(home, sim)
                             selected = methods.selected
                             Assert.True(home.TCPServerStart())
                             Try
                                 Dim client = Task.Run(Sub() Converse({"P", "C" & vbCr, Chr(4)}, answers))
                                 HomeTests.WaitFor(Function() client.IsCompleted)
                             Finally
                                 home.TCPServerStop()
                             End Try
                         End Sub)
        Assert.Equal(selected, methods.selected)
        Assert.Equal({"P", "Incorrect", "Closing."}, answers)
    End Sub

End Class
