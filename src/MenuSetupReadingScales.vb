' Presents and edits the settings of one reading scale, picked by selectedscale, with a menu
' layout that depends on the scale's equation code. setuptext builds the shared menus items,
' menuupdate fills in their displayed values, and menuactions carries out what the user picked by
' opening list, number, text, address and message dialogs. Key and soft-button events set
' menus.action and then call menuactions. Quitting writes the working copies tempfixed,
' tempequation and tempcsvdelimiter back into the scale's consts and saves the scale. For equation
' 104 the form also assigns a serial device or a network address for data collection, and it can
' probe incoming data to choose a field index.
Imports System.Threading
Imports System.Text

Public Class MenuSetupReadingScales
    Private presetmenuindex As Integer
    ''' <summary>
    ''' Off-screen header image, redrawn on each header timer tick and then shown in
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Private stats As New ADP400.stats.classStatsForm(Me.ToString)

    ''' <summary>
    ''' Graphics for drawing the menu outside Paint events, used by menuactions and the up/down soft
    ''' buttons; Load replaces it each time the form is shown.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics

    ''' <summary>
    ''' Idle timer; every key or button press kicks it, and its tick runs menus.actionIdleExit
    ''' followed by menuactions.
    ''' </summary>
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Index into scales.items; it must be set before the form loads, because Load and every menu
    ''' routine reach the scale through it.
    ''' </summary>
    Public selectedscale As Integer

    ''' <summary>
    ''' Working copy of consts(1), edited in the menu and written back to consts(1) only on quit,
    ''' for equations 102, 103, 105, 106 and 107.
    ''' </summary>
    Private tempfixed As Integer
    ''' <summary>
    ''' Low nibble of consts(3) for equation 104, used as an index into equationoptions (0 to 3) and
    ''' packed back on quit.
    ''' </summary>
    Private tempequation As Integer
    ''' <summary>
    ''' High nibble of consts(3) for equation 104; it picks the label lang.values(164 + n) and the
    ''' split character used when probing data.
    ''' </summary>
    Private tempcsvdelimiter As Integer

    ''' <summary>
    ''' Three labels indexed directly by consts(1) for equation 104, so that value has to stay
    ''' within 0 to 2.
    ''' </summary>
    Private refractoptions(2) As String
    ''' <summary>
    ''' Four labels indexed by tempequation; index 3 is the user-defined choice, which opens a text
    ''' editor.
    ''' </summary>
    Private equationoptions(3) As String

    ''' <summary>
    ''' When other code sets this, the next KeyUp only clears it and is otherwise ignored, so a held
    ''' key does not also fire its release action.
    ''' </summary>
    Public buttonheld As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MenuSetupReadingScales_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        ' tempfixed is read from consts(1) for every equation; for 104 that same constant holds
        ' the connection option, which menuactions edits in place rather than through tempfixed.
        tempfixed = CInt(scales.items(selectedscale).consts(1))
        If CByte(scales.items(selectedscale).equation) = 104 Then
            refractoptions(0) = lang.values(100) 'Off
            refractoptions(1) = lang.values(101) & " " & lang.values(116) 'RFM (FTDI) First Unit
            refractoptions(2) = lang.values(101) & " " & lang.values(119) 'RFM (TCP/IP address)
            equationoptions(0) = lang.values(160) 'None
            equationoptions(1) = lang.names(345).ToLower & " a" 'a
            equationoptions(2) = lang.names(345).ToLower & " b" 'b
            equationoptions(3) = lang.values(162) 'User-def
            ' consts(3) packs two fields. For example, 35 (&H23) gives tempequation = 35 And &HF =
            ' 3 and tempcsvdelimiter = (35 And &HF0) >> 4 = 2.
            tempequation = CInt(scales.items(selectedscale).consts(3)) And &HF
            tempcsvdelimiter = (CInt(scales.items(selectedscale).consts(3)) And &HF0) >> 4
        End If
        ' With True, setuptext clears the shared menus first, then builds this scale's items and
        ' fills their values through menuupdate.
        setuptext(True)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Copies the current settings into the items' displayed values; setuptext calls it at its end,
    ''' so the values are refreshed after every action.
    ''' </summary>
    Public Sub menuupdate()
        Select Case scales.items(selectedscale).equation
            Case 104
                ' Item 0 reads consts(1) directly, because case 0 of menuactions stores the chosen
                ' option in the scale straight away.
                Dim refractoption As Integer = CInt(scales.items(selectedscale).consts(1))
                menus.item(0).value = refractoptions(refractoption)
                menus.item(1).value = equationoptions(tempequation)
                menus.item(2).value = scales.items(selectedscale).consts(2).ToString
                ' Delimiter labels are consecutive entries starting at lang.values(164);
                ' alist.autolist in menuactions offers four entries from the same base.
                menus.item(3).value = lang.values(164 + tempcsvdelimiter)
                ' Stored zero-based and shown one-based: a stored 0 displays as 1.
                menus.item(4).value = (CInt(scales.items(selectedscale).consts(4)) + 1).ToString
                ' With option 0, items 3 to 5 get flag bit 4, which menuactions checks to ignore
                ' selections on them; any other option clears that bit again. And &HFB keeps only
                ' the other bits of the low byte.
                If refractoption = 0 Then
                    menus.item(3).flags = menus.item(3).flags Or 4
                    menus.item(4).flags = menus.item(4).flags Or 4
                    menus.item(5).flags = menus.item(5).flags Or 4
                Else
                    menus.item(3).flags = menus.item(3).flags And &HFB
                    menus.item(4).flags = menus.item(4).flags And &HFB
                    menus.item(5).flags = menus.item(5).flags And &HFB
                End If
            Case Else
                ' tempfixed 0 or 1 picks lang.values(108) or lang.values(109), the same two
                ' entries offered by alist.autolist in menuactions.
                menus.item(0).value = lang.values(108 + tempfixed) 'Off or X
        End Select
    End Sub

    ''' <summary>
    ''' Handles menus.action for the current item, then either quits (writing back the temp values
    ''' and saving the scale) or restores and redraws the menu. Both timers are stopped while
    ''' dialogs run and are re-enabled only if the form stays open.
    ''' </summary>
    Public Sub menuactions()
        Dim backup As New classmenu

        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Snapshot of the shared menus state, taken before any dialog runs and restored at the end
        ' unless the form is quitting.
        menus.backupto(backup)

        ' Items that carry flag bit 4 ignore select and toggle actions; quit is still handled
        ' further down.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then

                Select Case menus.curpos
                    Case 0
                        If scales.items(selectedscale).equation = 104 Then
                            Dim refractoption As Integer = CInt(scales.items(selectedscale).consts(1))
                            ' refractoption goes in as the current option and, if the list is
                            ' confirmed, comes back as the chosen index, which is stored in
                            ' consts(1) at once.
                            alist.autolistfromarray(refractoption, menus.item(menus.curpos).name, refractoptions, False)
                            If alist.action = classalist.actionresult.selected Then
                                scales.items(selectedscale).consts(1) = refractoption
                                ' Stays False unless the chosen option is fully set up; in that
                                ' case the block after the option branches falls back to option 0
                                ' and releases the port.
                                Dim newrefractoptionset As Boolean = False
                                If refractoption = 1 Then
                                    ' A non-zero handle means a port is already open for this use,
                                    ' so nothing more is needed.
                                    If colourandconnect.ftdi_rfm_handle <> 0 Then
                                        newrefractoptionset = True
                                    Else
                                        'no serialports allocated yet, find one!
                                        ftdi_closeserialports(True, True, True)
                                        instrument.ftdirfmserialno = ""
                                        Dim reply As Integer = 8
                                        ' The prompt repeats while any device is connected and the
                                        ' reply is 8; any other reply, or no devices left, ends
                                        ' the loop.
                                        While colourandconnect.ftdi.noofdevices("") > 0 And reply = 8
                                            reply = msgpopup.showdialog(menus.title, lang.dialogsnext(586, 1), lang.keyrefsmuli({1, 0, 0, 0}), 12, False, False, False, True, False, False, False)
                                        End While
                                        ' With no devices and a reply other than 1, the prompt
                                        ' repeats until exactly one device is present or the reply
                                        ' is 1.
                                        If colourandconnect.ftdi.noofdevices("") = 0 And reply <> 1 Then
                                            Do
                                                reply = msgpopup.showdialog(menus.title, lang.dialogsnext(588, 1), lang.keyrefsmuli({1, 0, 0, 0}), 13, False, False, False, False, True, False, False)
                                            Loop Until colourandconnect.ftdi.noofdevices("") = 1 Or reply = 1
                                        End If
                                        ' Goes on only with exactly one device present and a reply
                                        ' other than 1.
                                        If colourandconnect.ftdi.noofdevices("") = 1 And reply <> 1 Then
                                            ' That device must match exactly one entry of the
                                            ' description list; otherwise the message in the Else
                                            ' branch is shown.
                                            Dim foundlist() As Integer = colourandconnect.ftdi.finddevices({"US232R", "FT232R", "USB-RS232 Cable", "Chipi-X", "USB Null Modem Cable"})
                                            If foundlist.Length = 1 Then
                                                Dim DeviceName(64) As Byte
                                                ' Reads the first device's identifier into a 65-byte
                                                ' buffer through the D2XX driver; the string is
                                                ' taken from the bytes before the first zero byte.
                                                Dim st As D2XX_mod.FT_STATUS = D2XX_mod.FT_ListDevices(0, DeviceName, &H40000001)
                                                If st = D2XX_mod.FT_STATUS.FT_OK Then
                                                    Dim tempserialno As String = System.Text.Encoding.ASCII.GetString(DeviceName, 0, Array.IndexOf(DeviceName, CByte(0)))
                                                    Dim repeat As Boolean = False
                                                    ' An unassigned serial is stored, saved, opened and
                                                    ' confirmed. An assigned one shows its current
                                                    ' owner: reply 8 clears that assignment and loops so
                                                    ' the next pass takes the serial, while any other
                                                    ' reply ends the loop with the option still unset.
                                                    ' quittomeasurementdisplay also ends the loop.
                                                    Do
                                                        If Not colourandconnect.ftdi.alreadyassigned(tempserialno) Then
                                                            instrument.ftdirfmserialno = tempserialno
                                                            instrument.save()
                                                            ftdi_openserialports()
                                                            setSerialPorts()
                                                            msgpopup.showdialog(menus.title, lang.dialogsnext(556, 1) _
                                                                                , lang.keyrefsmuli({1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                                                            newrefractoptionset = True
                                                            repeat = True
                                                        Else
                                                            If msgpopup.showdialog(menus.title, lang.dialogsnext(590, 1) & vbCrLf & vbCrLf & _
                                                                    "   • " & colourandconnect.ftdi.alreadyassignedto(tempserialno), _
                                                                                   lang.keyrefsmuli({1, 0, 0, 9}), 2, False, False, False, False, False, False, False) = 8 Then
                                                                colourandconnect.ftdi.clearassignment(tempserialno)
                                                            Else
                                                                repeat = True
                                                            End If
                                                        End If
                                                    Loop Until repeat Or menus.quittomeasurementdisplay
                                                End If
                                            Else
                                                msgpopup.showdialog(menus.title, lang.dialogsnext(558, 1), lang.keyrefsmuli({1, 0, 0, 0}), 2, False, False, False, False, False, False, False)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Options 0 and 2 use no serial device, so the stored serial
                                    ' becomes "-" and the ports are closed.
                                    instrument.ftdirfmserialno = "-"
                                    instrument.save()
                                    ftdi_closeserialports(True, True, True)
                                    ' Option 2 asks for the address, and only Enter saves it to
                                    ' config and keeps the option. Option 0 leaves
                                    ' newrefractoptionset False, so the block below resets
                                    ' consts(1), which is already 0.
                                    If refractoption = 2 Then
                                        ipaddressin.address = config.read.rfmipaddress
                                        ipaddressin.title = lang.names(195)
                                        ipaddressin.caption = lang.names(226) & ":"
                                        ipaddressin.showdialog()
                                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                                            config.read.rfmipaddress = ipaddressin.address
                                            config.read.save()
                                            newrefractoptionset = True
                                        End If
                                    End If
                                End If
                                ' Fallback for a failed or cancelled setup: consts(1) goes back to
                                ' 0, the serial is cleared and any open port is closed.
                                If Not newrefractoptionset Then
                                    scales.items(selectedscale).consts(1) = 0
                                    If instrument.ftdirfmserialno <> "-" Then
                                        instrument.ftdirfmserialno = "-"
                                        instrument.save()
                                    End If
                                    If colourandconnect.ftdi_rfm_handle <> 0 Then
                                        ftdi_closeserialports(True, True, True)
                                    End If
                                End If
                            End If
                        Else
                            ' Scales other than 104 pick tempfixed from two entries starting at
                            ' lang.values(108).
                            alist.autolist(tempfixed, menus.item(0).name, 108, 2)
                        End If
                    Case 1
                        If scales.items(selectedscale).equation = 104 Then
                            ' Only tempequation changes here; it reaches consts(3) when the form
                            ' quits.
                            alist.autolistfromarray(tempequation, menus.item(menus.curpos).name, equationoptions, False)
                            If alist.action = classalist.actionresult.selected Then
                                If tempequation = 3 Then 'user-defined, but only set if selected
                                    alphain.title = trimendofstring(lang.names(339), 1)
                                    alphain.caption = lang.names(345)
                                    ' The user equation is limited to 200 characters, entered in
                                    ' lower case, and stored in config rather than in the scale.
                                    alphain.maxtextlen = 200
                                    alphain.allowcase = False
                                    alphain.lcase = True
                                    alphain.text = config.read.purityudequation
                                    alphain.note = lang.dialogsnext(584, 1)
                                    alphain.showdialog()
                                    alphain.note = ""
                                    If alphain.action = classalphain.alphainaction.enter Then
                                        config.read.purityudequation = alphain.text
                                        config.read.save()
                                    End If
                                End If
                            End If
                        End If
                    Case 2
                        If scales.items(selectedscale).equation = 104 Then
                            numin.caption = lang.names(101)
                            numin.title = menus.item(menus.curpos).name
                            numin.dform = 128
                            numin.minst = classnumin.states.negative
                            numin.maxst = classnumin.states.negativeexp
                            numin.value = scales.items(selectedscale).consts(2)
                            ' Accepts values from -1,000,000 to 1,000,000 and stores them in
                            ' consts(2) only when the entry is confirmed.
                            numin.showdialoglimitedrange(-1000000, 1000000, False, False)
                            If numin.action = classnumin.actionresults.entered Then
                                scales.items(selectedscale).consts(2) = numin.value
                            End If
                        End If
                    Case 3
                        If scales.items(selectedscale).equation = 104 Then
                            ' Changes only tempcsvdelimiter, which is packed into consts(3) on
                            ' quit.
                            alist.autolist(tempcsvdelimiter, menus.item(menus.curpos).name, 164, 4)
                        End If
                    Case 4
                        If scales.items(selectedscale).equation = 104 Then
                            numin.caption = lang.names(101)
                            numin.title = menus.item(menus.curpos).name
                            numin.dform = 128
                            numin.minst = classnumin.states.blank
                            numin.maxst = classnumin.states.blank
                            ' Edited one-based within 1 to 50 and stored zero-based, so entering 5
                            ' stores 4.
                            numin.value = CInt(scales.items(selectedscale).consts(4)) + 1
                            numin.showdialoglimitedrange(1, 50, False, False)
                            If numin.action = classnumin.actionresults.entered Then
                                scales.items(selectedscale).consts(4) = numin.value - 1
                            End If
                        End If
                    Case 5
                        If scales.items(selectedscale).equation = 104 Then 'set channel
                            ' Starts the collector if needed, runs it in connection-test mode with
                            ' a cleared buffer, and shows a progress popup while waiting.
                            If Not rfmcollectdata.running Then rfmcollectdata.start()
                            picPopup.Visible = True
                            drawprogress(picPopup, picHourglass, lang.dialogsnext(581, 1), lang.names(340))
                            Dim sw As New Stopwatch()
                            sw.Start()
                            rfmcollectdata.connectiontest = True
                            rfmcollectdata.pause = False
                            rfmcollectdata.received = ""
                            ' Polls every 100 ms on this thread. sw.Elapsed.Seconds is the seconds
                            ' component, so the wait ends when data arrives or after about 21
                            ' seconds; the collector is paused again afterwards.
                            Do
                                Thread.Sleep(100)
                            Loop Until rfmcollectdata.received <> "" Or sw.Elapsed.Seconds > 20
                            rfmcollectdata.pause = True
                            rfmcollectdata.connectiontest = False
                            If rfmcollectdata.received <> "" Then
                                ' Trailing CR, LF and null characters are removed so the last
                                ' field carries no line ending.
                                Dim received As String = rfmcollectdata.received.TrimEnd(ControlChars.Cr, ControlChars.Lf, ControlChars.NullChar)

                                ' Splits with the character for the current tempcsvdelimiter, even
                                ' if that choice is not yet saved.
                                Dim deviceinfo As String() = received.Split(New Char() {rfmcollectdata.csvdelimitercharacter(tempcsvdelimiter)})

                                Dim curpos As Integer = CInt(scales.items(selectedscale).consts(4))
                                Dim sb As New StringBuilder
                                sb.AppendFormat(lang.names(342), lang.names(180))
                                ' Clamps the stored index to the received fields: with consts(4) =
                                ' 7 and 5 fields the list opens at 4. Split returns at least one
                                ' field, so the result is never below 0.
                                If curpos >= deviceinfo.Length Then curpos = deviceinfo.Length - 1
                                If curpos <= 0 Then curpos = 0
                                alist.autolistfromarray(curpos, sb.ToString, deviceinfo, False)
                                If alist.action = classalist.actionresult.selected Then
                                    ' The chosen field position is stored zero-based, matching how
                                    ' item 4 displays it.
                                    scales.items(selectedscale).consts(4) = alist.curpos
                                End If
                            Else
                                ' No data arrived within the wait, so an error is shown and the
                                ' stored index is left unchanged.
                                msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogs(583), lang.keyrefsmuli({1, 0, 0, 0}), 2, False, False, False, False, False, False, False)
                            End If
                            picPopup.Visible = False
                        End If
                End Select
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And 12) <> 0 Then
                Select Case menus.curpos
                    Case 0 'toggle setting but only on or off and RFM
                        If scales.items(selectedscale).equation <> 104 Then
                            togglesetting(tempfixed, 0, 1, menus.action)
                        End If
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' The dma action is left as it is and falls through to the restore and redraw below.
        If (menus.action And classmenu.menuaction.dma) Then

        ElseIf (menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            ' Writes the working copies back: tempfixed goes into consts(1) for the single-item
            ' scales, and for 104 the two nibbles are packed, e.g. 3 Or (2 << 4) = 35. Other
            ' equation codes write nothing but are still saved.
            Select Case scales.items(selectedscale).equation
                Case 102, 107
                    scales.items(selectedscale).consts(1) = tempfixed
                Case 103
                    scales.items(selectedscale).consts(1) = tempfixed
                Case 104
                    scales.items(selectedscale).consts(3) = tempequation Or (tempcsvdelimiter << 4)
                Case 105
                    scales.items(selectedscale).consts(1) = tempfixed
                Case 106
                    scales.items(selectedscale).consts(1) = tempfixed
            End Select
            scales.items(selectedscale).save()
            ' Setting DialogResult closes the form when it is shown modally.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' The backup is restored first, then setuptext refreshes titles and values from the scale
        ' so that changes made by the action appear before the redraw.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(backup)
            setuptext()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True

            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Sets the menu title, items and count for the equation code; init clears menus first and is
    ''' passed only from Load. Unrecognised codes get no items. The title is also copied into
    ''' labTitle.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        ' Equations 102 and 107 share one layout; 105 and 106 use the same item label and differ
        ' only in title.
        Select Case CByte(scales.items(selectedscale).equation)
            Case 102, 107
                menus.title = lang.titles(47)
                menus.item(0).setup(lang.names(177), 3, "")
                menus.count = 1
            Case 103
                menus.title = lang.titles(48)
                menus.item(0).setup(lang.names(179), 3, "")
                menus.count = 1
            Case 105
                menus.title = lang.titles(49)
                menus.item(0).setup(lang.names(184), 3, "")
                menus.count = 1
            Case 106
                menus.title = lang.titles(50)
                menus.item(0).setup(lang.names(184), 3, "")
                menus.count = 1
            Case 104
                Dim sb As New StringBuilder
                ' lang.names(341) is used as a format string with lang.names(180) filling its
                ' placeholder.
                sb.AppendFormat(lang.names(341), lang.names(180))

                menus.title = lang.titles(46)
                menus.item(0).setup(lang.names(195), 1, "")
                menus.item(1).setup(lang.names(79).Trim(":"c), 1, "") 'equation choice
                menus.item(2).setup(lang.names(77), 1, "") 'x
                menus.item(3).setup(lang.names(346), 1, "") 'delimiter
                menus.item(4).setup(sb.ToString(), 1, "") 'spectrum index
                ' Item 5 starts the data probe in menuactions and shows no value.
                menus.item(5).setup(lang.names(340), 0, "") 'set channel
                menus.count = 6
            Case Else
                menus.title = "Scale Not Recognised"
                menus.count = 0
        End Select
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    ''' <summary>
    ''' Records the key, kicks the idle timer and lets menus interpret it; menuactions runs only
    ''' when that produced a non-zero action.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)

        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' F1 to F4 and their navigation equivalents only press the matching soft button visually here;
    ''' the action happens on key-up.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' On release the same keys call the soft buttons' MouseUp handlers, which run the actions;
    ''' Left and Right act only when the current item has flag bit 2.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Repaints the whole form from the menus state; other redraws go through g.
    ''' </summary>
    Private Sub MenuSetupReadingScales_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Saves the collected key statistics when the form closes.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub

    ''' <summary>
    ''' Soft key A quits through menuactions, which writes back and saves the scale.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' B and C move the cursor and redraw directly, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    ''' <summary>
    ''' D selects the current item, which menuactions then acts on.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Mouse-down only kicks the idle timer and shows the pressed colour; the matching MouseUp
    ''' restores the colour and runs the click action. The key handlers call these same methods.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Each soft button is drawn with its label from lang.keyrefs.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header each tick; menuactions disables this timer while its dialogs are open.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' On idle timeout, menus sets its idle action and menuactions handles it the same way as an
    ''' action from a key.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
