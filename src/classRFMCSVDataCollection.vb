' Receives measurement lines on a background thread, either as UDP datagrams or as bytes from an
' FTDI serial link, and feeds one numeric field into the result calculation. start opens the UDP
' listener and launches the worker. The worker loops until finish is set, honours pause, and
' signals each accepted value through updated. Transport, delimiter and field index come from the
' purity scale item's constants and are reread on every pass, so changes take effect without
' restarting.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Thread
Public Class classRFMCSVDataCollection

    Public running As Boolean
    Public pause As Boolean
    Public updated As Boolean
    Public finish As Boolean
    Public connectiontest As Boolean

    Public received As String = ""

    Private listener As UdpClient
    Private groupEP As System.Net.IPEndPoint


    ''' <summary>
    ''' Binds UDP port 11000 on all local addresses even when serial handling is configured, and
    ''' makes the thread a background thread so it does not keep the process alive.
    ''' </summary>
    Public Sub start()
        Dim t As New Threading.Thread(AddressOf RFMDataCSVCollection_Worker)
        running = True
        finish = False
        pause = False
        connectiontest = False
        groupEP = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 11000)
        listener = New UdpClient(groupEP)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Function csvdelimitercharacter(ByVal setting As Integer) As Char
        Select Case setting
            Case 1 : Return Chr(9)
            Case 2 : Return ";"
            Case 3 : Return " "
            Case Else : Return ","
        End Select
    End Function

    Public Function csvdelimiter(ByVal setting As Integer) As Char
        ' The high nibble selects the delimiter and the low nibble the equation. For example,
        ' setting &H21 gives (&H21 And &HF0) >> 4 = 2, a semicolon, and csvequation returns 1.
        Dim c As Integer = (setting And &HF0) >> 4
        Return csvdelimitercharacter(c)
    End Function

    Public Function csvequation(ByVal setting As Integer) As String
        Return setting And &HF
    End Function

    Private Sub RFMDataCSVCollection_Worker()
        Dim done As Boolean
        Dim rx(512) As Byte
        Dim i As Integer = 0
        Do
            Dim paused As Boolean = False
            ' Sleeps 250 ms per poll, so each pass takes at least that long and finish is noticed
            ' only at the end of a pass.
            Do
                Sleep(250)
                If pause = True Then paused = True
            Loop While pause = True
            Dim handling As Integer = CInt(scales.items(scales.findindex("purity", True)).consts(1))
            ' Data that arrived while paused is discarded, so the first reading after resuming is
            ' fresh.
            If paused Then
                If handling = 1 Then ftdi.commsPurge(ftdi_rfm_handle)
                If handling = 2 Then
                    While listener.Client.Available > 0
                        Dim rxudp() As Byte = listener.Receive(groupEP)
                    End While
                End If
            End If
            done = False
            If handling = 2 Then
                If listener.Client.Available > 0 Then
                    rx = listener.Receive(groupEP)
                    Dim n As Integer = -1
                    If rx.Length > 0 Then

                        ' Datagrams from any other sender are read and dropped.
                        If groupEP.Address.Equals(config.read.rfmipaddress) Then
                            done = True
                            i = rx.Length
                        End If
                    End If
                End If
            ElseIf handling = 1 Then
                Dim rxb(1) As Byte
                While ftdi.commsDataAvailable(ftdi_rfm_handle)
                    Dim status As FT_STATUS = ftdi.commreadbyte(ftdi_rfm_handle, rxb)
                    If status = FT_STATUS.FT_OK Then
                        ' NUL, CR and LF are not stored. Once i reaches rx.Length - 2 it stops
                        ' advancing, so an over-long line keeps overwriting the same slot.
                        If rxb(0) <> &H0 And rxb(0) <> &HD And rxb(0) <> &HA Then
                            rx(i) = rxb(0)
                            If i < (rx.Length - 2) Then i += 1
                        End If
                    End If
                    ' A line ends at LF. If no LF has arrived yet, i is kept and the next pass
                    ' continues the same partial line.
                    If rxb(0) = &HA Then
                        done = True
                        Exit While
                    End If
                End While
            End If
            If done Then
                received = Encoding.ASCII.GetString(rx, 0, i)
                'read the reading
                'purity usings commas or semicolons commasep() or maybe using tab
                'food.com2 using commas conv() (removing white characters!)
                Dim s() As String = received.Split(csvdelimiter(CInt(scales.items(scales.findindex("purity", True)).consts(3))))
                For j As Integer = 0 To s.Length - 1
                    s(j) = s(j).Trim(" ")
                Next
                Dim con As Integer = CInt(scales.items(scales.findindex("purity", True)).consts(4))
                ' consts(4) is the zero-based index of the wanted field after splitting and
                ' trimming.
                If s.Length > con Then
                    If s(con) <> "" Then
                        If s(con).Length > 2 Then
                            ' Example: "-  12.5" has k advance past both spaces to index 3, giving
                            ' "-12.5".
                            If s(con).Substring(0, 1) = "-" And s(con).Substring(1, 1) = " " Then 'handle the space between minus sign and number caused by setting the number to zero
                                Dim k As Integer = 1
                                While s(con).Substring(k, 1) = " " And k < s(con).Length - 1
                                    k += 1
                                End While
                                s(con) = "-" & s(con).Substring(k)
                            End If
                        End If
                        ' A field that CDbl cannot convert is ignored and leaves updated
                        ' unchanged. In connectiontest mode the value is only checked for
                        ' conversion, not stored or calculated.
                        Try
                            If Not connectiontest Then
                                result.eqconsts(3) = CDbl(s(con))
                                calcpol(True, False, resultreadtypes.measurement)
                            End If
                            updated = True
                        Catch ex As Exception

                        End Try
                    End If
                End If
                ' Reset only after a complete message, so the next one starts at the buffer start.
                i = 0
            End If
        Loop Until finish = True
        ' Runs once the loop ends; running then reports that the worker has stopped.
        listener.Close()
        running = False
    End Sub

End Class
