Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32


Partial Module colourandconnect

    Public Const ITEMSPACING As Integer = 4
    Public Const SOFTKEY_OPT_GRAY As Integer = 0
    Public Const SOFTKEY_OPT_SOLID As Integer = 1
    Public Const SOFTKEY_OPT_CORNER As Integer = 2
    Public Const SOFTKEY_OPT_TOP As Integer = 3
    ''' <summary>
    ''' The three values run from 0 to 2, the same range as the second index that createpeltiericons
    ''' fills in bm_peltiericons.
    ''' </summary>
    Public Const PELTIERICONS_DANGER As Integer = 0
    Public Const PELTIERICONS_WARNING As Integer = 1
    Public Const PELTIERICONS_SUCCESS As Integer = 2
    ''' <summary>
    ''' These seven values run from 0 to 6, the same range as the first index that
    ''' createpeltiericons fills in bm_peltiericons.
    ''' </summary>
    Public Const PELTIERICONS_ICON As Integer = 0
    Public Const PELTIERICONS_WIGGLE0 As Integer = 1
    Public Const PELTIERICONS_WIGGLE1 As Integer = 2
    Public Const PELTIERICONS_WIGGLE2 As Integer = 3
    Public Const PELTIERICONS_WIGGLE3 As Integer = 4
    Public Const PELTIERICONS_TICK As Integer = 5
    Public Const PELTIERICONS_CROSS As Integer = 6

    ''' <summary>
    ''' The password argument is marshalled explicitly as a single-byte, null-terminated string, and
    ''' the Boolean result is the only success signal this declaration exposes.
    ''' </summary>
    Public Declare Function NTLMSetUserInfo Lib "Ntlmssp.dll" (ByVal pszUser As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal pszPassword As String) As Boolean   'a user without a PIN passes NULL
    Public Declare Function NTLMDeleteUser Lib "Ntlmssp.dll" (ByVal pszUser As String) As Boolean

    ''' <summary>
    ''' Module fields initialise in declaration order, so these base colours must stay above the
    ''' button and header aliases that copy them. Color is a structure, so each alias holds its own
    ''' copy, and reassigning a palette field at run time leaves the aliases unchanged.
    ''' </summary>
    Public COLOUR_PALETTE_XYLEMBLUE As Drawing.Color = Color.FromArgb(0, 133, 173)
    Public COLOUR_PALETTE_XYLEMGREEN As Drawing.Color = Color.FromArgb(0, 154, 68)
    Public COLOUR_PALETTE_XYLEMPURPLE As Drawing.Color = Color.FromArgb(97, 94, 155)
    Public COLOUR_PALETTE_PANTONE152C As Drawing.Color = Color.FromArgb(229, 114, 0)
    Public COLOUR_PALETTE_PANTONE193C As Drawing.Color = Color.FromArgb(191, 13, 62)
    Public COLOUR_PALETTE_PANTONE7531C As Drawing.Color = Color.FromArgb(122, 104, 85)
    Public COLOUR_PALETTE_FLINTGREY As Drawing.Color = Color.FromArgb(131, 131, 133)
    Public COLOUR_PALETTE_GOOSEGREY As Drawing.Color = Color.FromArgb(176, 176, 174)
    Public COLOUR_PALETTE_LIGHTGREY As Drawing.Color = Color.FromArgb(218, 216, 214)
    Public COLOUR_PALETTE_FLINTGREY_DOWN As Drawing.Color = Color.FromArgb(88, 88, 90)
    Public COLOUR_PALETTE_FLINTGREY_DISABLED As Drawing.Color = Color.FromArgb(165, 166, 165)

    Public COLOUR_BUTTON_RED As Drawing.Color = COLOUR_PALETTE_PANTONE193C
    Public COLOUR_BUTTON_ORANGE As Drawing.Color = COLOUR_PALETTE_PANTONE152C
    Public COLOUR_BUTTON_GREEN As Drawing.Color = COLOUR_PALETTE_XYLEMGREEN
    Public COLOUR_BUTTON_BLUE As Drawing.Color = COLOUR_PALETTE_XYLEMBLUE
    Public COLOUR_BUTTON_PURPLE As Drawing.Color = COLOUR_PALETTE_XYLEMPURPLE
    Public COLOUR_BUTTON_A_UP As Drawing.Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_B_UP As Drawing.Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_C_UP As Drawing.Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_D_UP As Drawing.Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_A_DOWN As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_B_DOWN As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_C_DOWN As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_D_DOWN As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_A_DISABLED As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DISABLED
    Public COLOUR_BUTTON_B_DISABLED As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DISABLED
    Public COLOUR_BUTTON_C_DISABLED As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DISABLED
    Public COLOUR_BUTTON_D_DISABLED As Drawing.Color = COLOUR_PALETTE_FLINTGREY_DISABLED

    ''' <summary>
    ''' loginiconoffset matches a header background against the palette values. A header colour
    ''' outside the palette still draws, but it gets the fallback icon strip.
    ''' </summary>
    Public COLOUR_HEADER_SUCCESS As Drawing.Color = COLOUR_PALETTE_XYLEMGREEN
    Public COLOUR_HEADER_WARNING As Drawing.Color = COLOUR_PALETTE_PANTONE152C
    Public COLOUR_HEADER_DANGER As Drawing.Color = COLOUR_PALETTE_PANTONE193C
    Public COLOUR_HEADER_BACKGROUND As Drawing.Color = Color.Black
    Public COLOUR_HEADER_SERVICE As Drawing.Color = COLOUR_PALETTE_XYLEMPURPLE
    Public COLOUR_HEADER_PURPLE As Drawing.Color = COLOUR_PALETTE_XYLEMPURPLE
    Public COLOUR_HEADER_BROWN As Drawing.Color = COLOUR_PALETTE_PANTONE7531C

    ''' <summary>
    ''' drawHeader writes its text with stdbrushwhite, a shared brush that lives as long as the
    ''' module. The header fill brush, by contrast, is created and disposed on every call.
    ''' </summary>
    Public stdbrushwhite As New Drawing.SolidBrush(Color.White)
    Public stdbrushblack As New Drawing.SolidBrush(Color.Black)

    ''' <summary>
    ''' VB array bounds are upper bounds, so this holds 8 by 4 entries. createpeltiericons fills
    ''' only indices 0 to 6 and 0 to 2, which leaves first index 7 and second index 3 as Nothing.
    ''' </summary>
    Public bm_peltiericons(7, 3) As Drawing.Bitmap

    Public usbdisk As New classUSBDisk
    Public pdfoutput As New classpdfoutput
    Public keyboardlayouts As New classkeyboardlayouts

    Public ftdi As New D2XX_mod.classFTD2XX
    ''' <summary>
    ''' A handle of 0 means no open device. The printer and CSV routines test for 0, call
    ''' ftdi_reconnectdevices, and then read these fields again to see whether the reconnect worked.
    ''' </summary>
    Public ftdi_com_handle As Long = 0
    Public ftdi_print_handle As Long = 0
    Public ftdi_rfm_handle As Long = 0

    ''' <summary>
    ''' Returns False when there is not exactly one readable disk or when the dialog is not
    ''' confirmed. On confirmation it starts the updater and ends the process, so the caller never
    ''' sees True. If Update\_description.dat is missing, the StreamReader constructor throws to the
    ''' caller.
    ''' </summary>
    Public Function updatesoftware(ByVal g As Graphics) As Boolean

        Dim usbdiskname As String = "" 'scanning usb disk for update files
        Dim msgstring As String

        updatesoftware = True

        If (usbdisk.singleusbdiskname(usbdiskname)) Then 'check is there only one usb disk
            Dim reader As New IO.StreamReader(usbdiskname & "\Update\_description.dat")
            Dim softwareversion As String

            softwareversion = reader.ReadToEnd()
            reader.Close()
            ' Only the text before the first carriage return is shown as the version. A file
            ' holding "V2" & vbCrLf & "notes" yields "V2", and the line feed stays on the second
            ' piece.
            msgstring = lang.dialogsnext(239, 1) & vbCr & vbCr & softwareversion.Split(vbCr)(0)

            ' A dialog result of 4 is the only one that proceeds. Every other result returns False
            ' without touching the disk.
            Select Case msgpopup.showdialog(lang.names(220), msgstring, lang.keyrefsmuli(1, 0, 18, 19), 3, False, False, False, False, False, False, False)
                Case 4
                    ' The security log entry is written before anything is copied, so the attempt
                    ' is recorded even if the copy fails.
                    syslog.add(classsyslog.types.security, lang.dialogs(241) & " (" & softwareversion.Split(vbCr)(0) & ").")
                    ' The popup is drawn on g before the blocking folder copy, so it stays on
                    ' screen while the copy runs.
                    globals.DrawPopupMessage(g, lang.dialogs(242), stdfont, "")
                    usbdisk.updatesoftwarecopyfolder(New IO.DirectoryInfo(usbdiskname & "\Update"))
                    Dim batteryprocess As System.Diagnostics.Process

                    ' The updater starts only after the copy completes, and the returned Process
                    ' is not used further.
                    batteryprocess = System.Diagnostics.Process.Start("\SDMemory\Tools\Software Update.exe", "")
                    Application.Exit()
                    ' Mono's Exit ends only the innermost dialog's loop; the ones below it would wait on
                    ' with every window gone, so the program ends here.
                    End
                Case Else
                    updatesoftware = False
            End Select
        Else
            updatesoftware = False

        End If

    End Function

    ''' <summary>
    ''' Returns False at the first of these nine characters the name contains; "data:1", for
    ''' example, fails on the colon. An empty string contains none of them and passes, and nothing
    ''' else, such as length, is checked.
    ''' </summary>
    Public Function validatefilename(ByVal filename As String) As Boolean
        Dim invalidstrings() As String = {"<", ">", "/", "\", "|", "?", "*", Chr(34), ":"}
        Dim loopstring As String

        validatefilename = True

        For Each loopstring In invalidstrings
            If filename.Contains(loopstring) Then
                validatefilename = False
                Exit For
            End If
        Next

    End Function

    Sub drawHeader(ByRef bmtarget As Drawing.Bitmap, ByVal titletext As String, Optional ByVal forcetitle As Boolean = False, Optional ByVal forceuser As Boolean = False)

        ' Both Static locals keep their values across every call, so all screens share one header
        ' state: whether the user name is showing, and how long it has been shown.
        Static showuserlevel As Boolean = False
        Dim g As Graphics = Graphics.FromImage(bmtarget)
        Static timercount As Stopwatch = New Stopwatch
        Dim titletextoffset As Integer = 12

        timercount.Start()

        ' With nobody logged in, or a protection level below 4, forcetitle is set on every call.
        ' That also restarts the timer every time, so the 4-second toggle below never fires and
        ' the title stays.
        If (users.loggedin = 0) Or (users.protectionlevel < 4) Then forcetitle = True 'if not level 4 or no user logged display title only

        If forcetitle Then showuserlevel = False
        If forceuser Then showuserlevel = True

        If forcetitle Or forceuser Then
            timercount.Reset()
            timercount.Start()
        End If

        ' Polls every 50 ms until headerinfoupdated is False, so the info bitmap is not drawn
        ' while that flag is set. If the flag never clears, this call never returns.
        While headerinfoupdated
            Thread.Sleep(50)
        End While

        Dim headerbrush As New Drawing.SolidBrush(globalheadercolour)
        ' Only the left part is filled; the right headerinfowidth pixels are covered afterwards by
        ' headerinfobitmap. With headerinfowidth 100, the fill is 380 pixels wide.
        g.FillRectangle(headerbrush, 0, 0, 480 - headerinfowidth, headerheight)
        headerbrush.Dispose()

        Dim titletextstring As String = titletext

        ' The toggle runs only when drawHeader is called. Title and user name therefore alternate
        ' no faster than every 4 s, and only as often as a screen redraws its header.
        If timercount.ElapsedMilliseconds > 4000 Then
            showuserlevel = showuserlevel Xor True
            timercount.Reset()
            timercount.Start()
        End If

        If (showuserlevel) Then
            ' The user icon sheet holds 14-by-20 icons stacked 20 pixels apart, one per header
            ' colour. The chosen icon is copied from (0, offset) to (8, 10), and the text start
            ' moves from 12 to 32 to clear it.
            Dim loginiconcolh As Integer = loginiconoffset(globalheadercolour)

            titletextstring = users.loggedinuser.name

            Dim rect3 As New Rectangle(0, loginiconcolh, 14, 20)
            Dim rect2 As New Rectangle(8, 10, 14, 20)

            g.DrawImage(My.Resources.bm_usericons, rect2, rect3, GraphicsUnit.Pixel)
            titletextoffset = titletextoffset + 20
        End If

        ' The width budget is 480 minus the info area, a 4-pixel margin and the text start. With
        ' headerinfowidth 100 and the user icon shown, 480 - 100 - 4 - 32 leaves 344 pixels before
        ' "..." trimming applies.
        trimstring(g, stdfont, titletextstring, "...", 480 - headerinfowidth - 4 - titletextoffset)
        g.DrawString(titletextstring, stdfont, stdbrushwhite, titletextoffset, 8 + stdfontlangyoffset)

        g.DrawImage(headerinfobitmap, 480 - headerinfowidth, 0)
        g.Dispose()

    End Sub

    Sub screenchanged(ByRef picboxHeaderInfo As PictureBox, ByRef headerbitmap As Drawing.Bitmap,
                      ByRef labTitle As Label, Optional ByVal forceshowtitle As Boolean = True, Optional ByVal forceshowuser As Boolean = False)

        ' When the measurement display is active, its one-second tick runs at once, so the header
        ' info is refreshed before the header is redrawn rather than up to a second later.
        If (measurementdisplayactive) Then frmMeasurementDisplay.timerBackgroundTasksOneSecond_Tick(Nothing, Nothing)
        ' The default forceshowtitle of True makes every screen change show the title and restart
        ' the 4-second toggle timer.
        drawHeader(headerbitmap, labTitle.Text, forceshowtitle, forceshowuser)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' Colours are compared through ToArgb, so a named colour and an equal RGB value match. Each
    ''' match moves 20 pixels down the icon sheet: COLOUR_HEADER_DANGER gives 0, COLOUR_HEADER_BROWN
    ''' gives 100, and any unlisted colour, such as the flint or light greys, gives 160.
    ''' </summary>
    Public Function loginiconoffset(ByVal backcolour As Color) As Integer

        'get icon offset from backcolour
        If (backcolour.ToArgb = COLOUR_PALETTE_PANTONE193C.ToArgb) Then Return 0
        If (backcolour.ToArgb = COLOUR_PALETTE_PANTONE152C.ToArgb) Then Return 20
        If (backcolour.ToArgb = COLOUR_PALETTE_XYLEMGREEN.ToArgb) Then Return 40
        If (backcolour.ToArgb = COLOUR_PALETTE_XYLEMBLUE.ToArgb) Then Return 60
        If (backcolour.ToArgb = COLOUR_PALETTE_XYLEMPURPLE.ToArgb) Then Return 80
        If (backcolour.ToArgb = COLOUR_PALETTE_PANTONE7531C.ToArgb) Then Return 100
        If (backcolour.ToArgb = Color.Black.ToArgb) Then Return 120
        If (backcolour.ToArgb = COLOUR_PALETTE_GOOSEGREY.ToArgb) Then Return 140
        Return 160

    End Function

    ''' <summary>
    ''' Must run before bm_peltiericons is read. Entry (i, j) receives the 10-by-20 tile found at
    ''' (10 * i, 20 * j) on the resource sheet, drawn at 0,0 of its own bitmap. For i = 6 and j = 2
    ''' that is the tile at (60, 40), so the sheet spans 70 by 60 pixels.
    ''' </summary>
    Public Sub createpeltiericons()

        Dim imgrectfrom As Rectangle = New Rectangle(0, 0, 10, 20)
        Dim imgrectto As Rectangle
        Dim testtimer As New Stopwatch

        testtimer.Reset()
        testtimer.Start()

        For i = 0 To 6
            For j = 0 To 2
                imgrectto = New Rectangle(10 * i, 20 * j, 10, 20)
                bm_peltiericons(i, j) = New Drawing.Bitmap(10, 20)
                Dim g As Graphics

                g = Graphics.FromImage(bm_peltiericons(i, j))
                g.DrawImage(My.Resources.bm_peltiericons, imgrectfrom, imgrectto, GraphicsUnit.Pixel)

                g.Dispose()
            Next
        Next

        testtimer.Stop()

    End Sub

    ''' <summary>
    ''' "/" gives a Double, which is rounded to the nearest even integer when stored: (1 + 2) / 2 =
    ''' 1.5 becomes 2, and (2 + 3) / 2 = 2.5 also becomes 2. The average of two bytes never exceeds
    ''' 255, and the result is always opaque whatever the inputs' alpha.
    ''' </summary>
    Public Function coloursaverage(ByVal colourA As Drawing.Color, ByVal colourB As Drawing.Color) As Drawing.Color

        Dim red, green, blue As Integer

        red = (CInt(colourA.R) + colourB.R) / 2
        green = (CInt(colourA.G) + colourB.G) / 2
        blue = (CInt(colourA.B) + colourB.B) / 2

        If (red > 255) Then red = 255
        If (green > 255) Then green = 255
        If (blue > 255) Then blue = 255

        Return Color.FromArgb(red, green, blue)

    End Function

    ''' <summary>
    ''' Adds per channel and saturates at 255, so (200, 100, 0) plus (100, 100, 10) gives (255, 200,
    ''' 10). Alpha is dropped, so the result is opaque.
    ''' </summary>
    Public Function coloursadd(ByVal colourA As Drawing.Color, ByVal colourB As Drawing.Color) As Drawing.Color

        Dim red, green, blue As Integer

        red = CInt(colourA.R) + colourB.R
        green = CInt(colourA.G) + colourB.G
        blue = CInt(colourA.B) + colourB.B

        If (red > 255) Then red = 255
        If (green > 255) Then green = 255
        If (blue > 255) Then blue = 255

        Return Color.FromArgb(red, green, blue)

    End Function

    ''' <summary>
    ''' Subtracts per channel and stops at 0, so (50, 100, 200) minus (100, 50, 0) gives (0, 50,
    ''' 200). The result is opaque whatever the alpha of either input.
    ''' </summary>
    Public Function colourssubtract(ByVal colourA As Drawing.Color, ByVal colourB As Drawing.Color) As Drawing.Color

        Dim red, green, blue As Integer

        red = CInt(colourA.R) - colourB.R
        green = CInt(colourA.G) - colourB.G
        blue = CInt(colourA.B) - colourB.B

        If (red < 0) Then red = 0
        If (green < 0) Then green = 0
        If (blue < 0) Then blue = 0

        Return Color.FromArgb(red, green, blue)

    End Function

    ''' <summary>
    ''' Printer 0 means the configured type. Types 4, 1 and 2 are handled, and any other value
    ''' returns True without opening anything. On success the network case leaves NetworkPrinterPort
    ''' and NetworkPrintedStream open for later writes, until closeprinterconnection runs.
    ''' </summary>
    Public Function openprinterconnection(Optional ByVal printer As Byte = 0, Optional ByVal ipaddress As Net.IPAddress = Nothing) As Boolean

        openprinterconnection = True

        'if the printertype is not defined then use the config record
        If printer = 0 Then
            printer = config.record.printer
        End If

        Select Case printer
            Case 4  'network
                If (ipaddress Is Nothing) Then ipaddress = config.record.printeripaddress
                NetworkPrinterPort = New TcpClient
                If (NetworkPrinterPort.Client.Connected = False) Then
                    Try
                        ' Port 9100 is the usual raw printing port. A refused or unreachable
                        ' connection throws, and the Catch turns that into a False result.
                        NetworkPrinterPort.Connect(ipaddress, 9100)
                    Catch ex As Exception
                        openprinterconnection = False
                    End Try
                End If
                If (openprinterconnection) Then
                    If (NetworkPrinterPort.Client.Connected) Then
                        NetworkPrintedStream = NetworkPrinterPort.GetStream()
                        If (NetworkPrintedStream.CanWrite) Then
                            ' pclseta4 is sent as soon as the stream opens, so it comes before
                            ' every job written over this connection.
                            NetworkPrintedStream.Write(pclseta4, 0, pclseta4.Length)
                        Else
                            openprinterconnection = False
                        End If
                    Else
                        openprinterconnection = False
                    End If
                End If
            Case 1  'serial
                ' When a print serial number other than "-" is configured and there is no handle,
                ' the device is reconnected. Otherwise a space and line break are written as a
                ' probe, and any non-zero status also triggers a reconnect.
                Dim ftdistatus As D2XX_mod.FT_STATUS
                Dim outputstring As String

                'reconnect USB if required
                If (instrument.ftdiprintserialno <> "-") And (ftdi_print_handle = 0) Then
                    ftdi_reconnectdevices(True)
                Else
                    'need dummy call for testing the connectionr
                    outputstring = " " + vbCrLf
                    ftdistatus = ftdi.commwrite(ftdi_print_handle, outputstring)
                    If (ftdistatus <> 0) Then
                        ftdi_reconnectdevices(True)
                    End If
                End If

                If (ftdi_print_handle = 0) Then
                    ' Each dialog result of 8 reconnects the device. The loop ends once a handle
                    ' appears or any other result comes back, and the final handle decides the
                    ' return value.
                    While msgpopup.showdialog(lang.names(39), lang.dialogsnext(558, 1), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8
                        'retry
                        ftdi_reconnectdevices(True)
                        If (ftdi_print_handle <> 0) Then
                            Exit While
                        End If
                    End While

                    If ftdi_print_handle = 0 Then
                        openprinterconnection = False
                    Else
                        openprinterconnection = True
                    End If
                End If

            Case 2

                Dim USBDISKPrinterData() As Byte
                Dim printerloopcount As Integer

                ' ReDim to -1 gives an empty array, so the calls below send zero bytes and only
                ' test the connection; a return of 0 counts as connected.
                ReDim USBDISKPrinterData(-1)

                'need dummy call for testing the connectionr
                Application.DoEvents()
                printerloopcount = USB_Printer_Print(USBDISKPrinterData.Length, USBDISKPrinterData)
                ' A failed first probe is retried once after pumping messages, before the user is
                ' asked. After that, each dialog result of 8 probes again until a probe returns 0.
                If printerloopcount = 0 Then
                    Application.DoEvents()
                    printerloopcount = USB_Printer_Print(USBDISKPrinterData.Length, USBDISKPrinterData)
                End If

                'check the connection, and reconnect USB if needed
                If (printerloopcount <> 0) Then
                    While msgpopup.showdialog(lang.names(39), lang.dialogs(572), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8
                        'retry
                        Application.DoEvents()
                        printerloopcount = USB_Printer_Print(USBDISKPrinterData.Length, USBDISKPrinterData)
                        If (printerloopcount = 0) Then
                            Exit While
                        End If
                    End While
                End If

                If printerloopcount <> 0 Then openprinterconnection = False


        End Select

    End Function

    ''' <summary>
    ''' Only the network type holds anything to close. Serial handles stay in the module fields for
    ''' the next openprinterconnection to reuse.
    ''' </summary>
    Public Sub closeprinterconnection(Optional ByVal printer As Byte = 0)

        'if the printertype is not defined then use the config record
        If printer = 0 Then
            printer = config.record.printer
        End If

        Select Case printer
            Case 4  'network
                If NetworkPrinterPort IsNot Nothing Then
                    If NetworkPrintedStream IsNot Nothing Then NetworkPrintedStream.Close()
                    NetworkPrinterPort.Close()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Only destination 0 uses the serial device; every other limsdest returns True without any
    ''' check.
    ''' </summary>
    Public Function opencsvconnection() As Boolean

        opencsvconnection = True

        If (config.record.limsdest = 0) Then

            Dim ftdistatus As D2XX_mod.FT_STATUS
            Dim outputstring As String
            Dim iswrittenbytes As Integer

            'reconnect USB if required
            If ftdi_com_handle = 0 Then
                ftdi_reconnectdevices(True)
            Else
                'need dummy call for testing the connectionr
                outputstring = ""
                iswrittenbytes = 0
                ' A zero-length FT_Write serves as the probe, and a non-zero status sends the
                ' device through a reconnect.
                ftdistatus = D2XX_mod.FT_Write(ftdi_com_handle, outputstring, 0, iswrittenbytes)
                If (ftdistatus <> 0) Then
                    ftdi_reconnectdevices(True)
                End If
            End If

            If (ftdi_com_handle = 0) Then
                ' Same retry loop as the serial printer: a dialog result of 8 reconnects, anything
                ' else stops, and the final handle decides the result.
                While msgpopup.showdialog(lang.names(40), lang.dialogsnext(558, 1), lang.keyrefsmuli(1, 0, 0, 24), 3, False, False, False, False, False, False, False) = 8
                    'retry
                    ftdi_reconnectdevices(True)
                    If (ftdi_com_handle <> 0) Then
                        Exit While
                    End If
                End While

                If ftdi_com_handle = 0 Then
                    opencsvconnection = False
                Else
                    opencsvconnection = True
                End If
            End If

        End If

    End Function

    ''' <summary>
    ''' Only the first array element is read, and missing octets stay 0, so "10.1" gives 10.1.0.0.
    ''' The call throws to the caller on a part that is not a number from 0 to 255, on more than
    ''' four parts, or on an empty array.
    ''' </summary>
    Public Function stringarrayiptoipaddress(ByVal stringipaddress() As String) As Net.IPAddress

        Dim tempstring() As String
        Dim tempbytes(3) As Byte

        tempstring = stringipaddress(0).Split(CChar("."))

        For i = 0 To UBound(tempstring)
            tempbytes(i) = CByte(tempstring(i))
        Next

        stringarrayiptoipaddress = New Net.IPAddress(tempbytes)

    End Function

    Public Function stringiptoipaddress(ByVal stringipaddress As String) As Net.IPAddress

        Dim tempstring() As String
        Dim tempbytes(3) As Byte
        Dim invalidip As Boolean
        Dim i As Integer
        Dim ex As Exception

        tempstring = stringipaddress.Split(CChar("."))
        invalidip = False

        For i = 0 To UBound(tempstring)

            Try
                tempbytes(i) = CByte(tempstring(i))
            Catch ex
                invalidip = True
                Exit For
            End Try

        Next

        If (invalidip) Then
            Dim blanktempbytes(3) As Byte

            blanktempbytes(0) = 0
            blanktempbytes(1) = 0
            blanktempbytes(2) = 0
            blanktempbytes(3) = 0

            tempbytes = blanktempbytes
        End If

        stringiptoipaddress = New Net.IPAddress(tempbytes)

    End Function

    ''' <summary>
    ''' Runs the services command with start or stop and TEL0:, blocking until it exits. The exit
    ''' code is not read, so the result is True whenever the command launched; a launch failure
    ''' throws instead.
    ''' </summary>
    Private Function telnetservicestartstop(ByVal startservice As Boolean) As Boolean

        Dim p As Process

        If startservice Then
            p = New Process()
            p.StartInfo = New ProcessStartInfo("services", "start TEL0:")
        Else
            p = New Process()
            p.StartInfo = New ProcessStartInfo("services", "stop TEL0:")
        End If

        p.Start()
        p.WaitForExit()
        p.Dispose()

        telnetservicestartstop = True

    End Function

    Public Function telnetservicestart() As Boolean
        Return telnetservicestartstop(True)
    End Function

    Public Function telnetservicestop() As Boolean
        Return telnetservicestartstop(False)
    End Function

    ''' <summary>
    ''' BaseDir and DefaultDir receive the same path, and both are written before
    ''' users.refreshftpservice is called. If the Comm\FTPD key is missing, OpenSubKey returns
    ''' Nothing and the first SetValue throws.
    ''' </summary>
    Public Function setftproot(ByVal ftproot As String) As Boolean

        Dim registry_ftpd As RegistryKey

        registry_ftpd = Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)

        registry_ftpd.SetValue("BaseDir", ftproot)
        registry_ftpd.SetValue("DefaultDir", ftproot)

        'now need to restart the service so that settings take effect
        users.refreshftpservice()
        registry_ftpd.Close()
        setftproot = True

    End Function

    ''' <summary>
    ''' Built once at module start-up through the keyboardlayouts field. _available keeps layouts in
    ''' registry enumeration order, which is the order available returns and selectedindex counts
    ''' in.
    ''' </summary>
    Public Class classkeyboardlayouts
        Public Class classkeyboardlayout
            Public name As String
            Public code As String
            Public Sub New(ByVal _name As String, ByVal _code As String)
                name = _name
                code = _code
            End Sub
        End Class
        Dim _available As New List(Of classkeyboardlayout)
        Public selected As String = "unknown"
        Public selectedindex As Integer = -1
        Public Sub New()
            Dim k As RegistryKey
            Dim layoutstext(), layoutcodes() As String

            Dim loopcount As Integer

            ' Each subkey name under Layouts is taken as a layout code, and its lowercased "Layout
            ' Text" value as its name. A missing value reads as Nothing, which VB compares equal
            ' to "", so that name becomes "-".
            k = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Layouts", False)
            layoutcodes = k.GetSubKeyNames

            ReDim layoutstext(layoutcodes.Length)

            For loopcount = 0 To layoutcodes.Count - 1
                k = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Layouts\" & layoutcodes(loopcount), False)
                layoutstext(loopcount) = k.GetValue("Layout Text")
                If (layoutstext(loopcount) = "") Then layoutstext(loopcount) = "-"
                layoutstext(loopcount) = layoutstext(loopcount).ToLower
                _available.Add(New classkeyboardlayout(layoutstext(loopcount), layoutcodes(loopcount)))
                k.Close()

            Next


            ' The default value of Preload holds the active code. Registry subkey names are
            ' unique, so at most one code matches; with no match, selected stays "unknown" and
            ' selectedindex stays -1.
            k = Registry.CurrentUser.OpenSubKey("keyboard layout\Preload", False)
            Dim layout As String = k.GetValue("")

            For loopcount = 0 To layoutcodes.Count - 1
                If layoutcodes(loopcount) = layout Then
                    selected = layoutstext(loopcount)
                    selectedindex = loopcount
                End If

            Next

        End Sub

        ''' <summary>
        ''' The input is lowercased to match the stored names, so "UK" finds "uk". With no match,
        ''' the previous selection is written back, and if nothing was ever selected, _available(-1)
        ''' throws.
        ''' </summary>
        Public Sub setselected(ByVal selecteddesc As String)
            For loopcount = 0 To _available.Count - 1
                If (_available.Item(loopcount).name = selecteddesc.ToLower) Then
                    selectedindex = loopcount
                    selected = _available(loopcount).name
                End If
            Next

            Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey("keyboard layout\Preload", True)
            k.SetValue("", _available(selectedindex).code)
            k.Close()
        End Sub

        ''' <summary>
        ''' Builds a fresh array on each call, so callers may change it freely; an empty list gives
        ''' a zero-length array.
        ''' </summary>
        Public Function available() As String()
            Dim loopcount As Integer
            Dim layouts() As String

            ReDim layouts(_available.Count - 1)

            For loopcount = 0 To _available.Count - 1
                layouts(loopcount) = _available(loopcount).name
            Next

            Return layouts

        End Function

    End Class

    Partial Public Class classUSBDisk

        ''' <summary>
        ''' Holds -1 until noofusbdisks first runs with updatelast True.
        ''' </summary>
        Public lastnoofusbdisks As Integer = -1

        ''' <summary>
        ''' Counts root folders whose full path starts with USBDisk, USBStick or Hard Disk after one
        ''' leading character, such as "\USBDisk2"; a folder whose files cannot be listed is
        ''' skipped. Passing False leaves lastnoofusbdisks at the earlier count for comparison.
        ''' </summary>
        Public Function noofusbdisks(Optional ByVal updatelast As Boolean = True) As Integer

            Dim top As New IO.DirectoryInfo("\")
            Dim subdirs() As IO.DirectoryInfo
            Dim usbdiskssdirinfo As IO.DirectoryInfo
            Dim usbdiskfilenames() As String

            noofusbdisks = 0
            subdirs = top.GetDirectories

            For Each usbdiskssdirinfo In subdirs
                If (((usbdiskssdirinfo.FullName Like "?USBDisk*")) Or
                    ((usbdiskssdirinfo.FullName Like "?USBStick*")) Or
                    ((usbdiskssdirinfo.FullName Like "?Hard Disk*"))) Then
                    'folder exists
                    Try
                        usbdiskfilenames = IO.Directory.GetFiles(usbdiskssdirinfo.FullName)
                        noofusbdisks = noofusbdisks + 1
                    Catch ex As Exception
                    End Try
                End If
            Next

            If updatelast Then lastnoofusbdisks = noofusbdisks

        End Function

        ''' <summary>
        ''' Unlike noofusbdisks, this counts matching folders without reading them, so "\USBDisk"
        ''' plus an unreadable "\Hard Disk" makes two and returns False. The folder is listed only
        ''' when there is exactly one match, and usbdiskname changes only if that listing succeeds.
        ''' </summary>
        Public Function singleusbdiskname(ByRef usbdiskname As String) As Boolean

            Dim top As New IO.DirectoryInfo("\")
            Dim subdirs() As IO.DirectoryInfo
            Dim usbdiskssdirinfo As IO.DirectoryInfo
            Dim usbdiskfilenames() As String

            Dim usbdisksdiscovered As Integer = 0
            Dim singleusbdiskfullname As String = ""

            singleusbdiskname = True

            subdirs = top.GetDirectories

            For Each usbdiskssdirinfo In subdirs
                If (((usbdiskssdirinfo.FullName Like "?USBDisk*")) Or
                    ((usbdiskssdirinfo.FullName Like "?USBStick*")) Or
                    ((usbdiskssdirinfo.FullName Like "?Hard Disk*"))) Then
                    'folder exists
                    usbdisksdiscovered = usbdisksdiscovered + 1
                    singleusbdiskfullname = usbdiskssdirinfo.FullName
                End If
            Next

            If usbdisksdiscovered = 1 Then
                Try
                    usbdiskfilenames = IO.Directory.GetFiles(singleusbdiskfullname)
                    usbdiskname = singleusbdiskfullname
                Catch ex As Exception
                    singleusbdiskname = False
                End Try
            Else
                singleusbdiskname = False
            End If

        End Function

        Public Function movefiles() As Boolean
            Return moveorcopyfiles(True)
        End Function

    End Class

End Module
