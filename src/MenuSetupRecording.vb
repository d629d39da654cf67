' Runs the recording setup menu with five items (mode, printer, LIMS output, trace and ports),
' editing the shared config.record in place. Load snapshots config.record into backuprecord and
' builds the items through setuptext, and menuupdate turns the current settings into the value
' text shown beside each item. Keys, soft-key presses and the idle timer all set menus.action and
' call menuactions. That runs the chosen editor, then either restores the menu and redraws, or on
' quit checks the combination of settings before saving and closing. Both timers are paused while
' menuactions runs and are re-enabled only if the form stays open.
#Region " Imports "
Imports System.IO.File
Imports System.Drawing.Drawing2D
Imports System.Data.SqlServerCe
#End Region ' Imports 

Public Class MenuSetupRecording
#Region " Constructer "
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
#End Region ' Constructer 

#Region " Variables "
    ''' <summary>
    ''' Header image 480 pixels wide, redrawn on every tick of timerUpdateHeader and handed to
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Copy of config.record taken in Load; on exit, config.record.different(backuprecord) decides
    ''' whether anything is saved and logged.
    ''' </summary>
    Private backuprecord As New classconfig.classrecord
    ''' <summary>
    ''' Graphics used to draw the menu outside the Paint handler; it is replaced in Load and
    ''' disposed in menu_Closed.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Display names for limsformat 0 to 2, indexed by the stored value; index 0 holds the same
    ''' text menuupdate shows when LIMS output is off.
    ''' </summary>
    Private valuesLIMSFormat(2) As String
    ''' <summary>
    ''' Display names for limsdest 0 to 3, indexed by the stored value and also passed as the choice
    ''' list to the destination picker.
    ''' </summary>
    Private valuesLIMSDest(3) As String
    ''' <summary>
    ''' When set, the next KeyUp is swallowed and the flag cleared instead of acting on the key.
    ''' </summary>
    Public buttonheld As Boolean
#End Region ' Variables 

#Region " Code "
#Region " Setup "
    Private Sub MenuSetupRecording_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = Me.CreateGraphics   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        ' The snapshot is taken before any editing, so a quit with nothing changed skips the save
        ' and the log entry.
        config.record.copycontents(backuprecord)
        ' Devices are reconnected on opening only when the stored printer choice is 1, the serial
        ' printer path that menuactions also handles separately.
        If config.record.printer = 1 Then
            ftdi_reconnectdevices(False)
        End If

        ' Filled on every load from the language tables, so the labels follow the current
        ' language.
        valuesLIMSFormat(0) = lang.values(7)
        valuesLIMSFormat(1) = lang.values(173)
        valuesLIMSFormat(2) = lang.values(172)
        valuesLIMSDest(0) = lang.values(116)
        valuesLIMSDest(1) = lang.values(119)
        valuesLIMSDest(2) = lang.values(158)
        valuesLIMSDest(3) = lang.values(174)

        ' init True clears the menu before the items are rebuilt.
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Sets the title and the five item names, then calls menuupdate for their values. The names
    ''' are also the keys that menuactions matches in its Select Case, so changing a name here
    ''' changes which branch runs.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        If init Then
            menus.clear(True)
        End If

        menus.title = lang.titles(57)
        menus.item(0).setup(lang.names(46), 3, "")
        menus.item(1).setup(lang.names(39), 1, "")
        menus.item(2).setup(lang.names(350), 1, "")
        menus.item(3).setup(lang.names(34), 0, "")
        menus.item(4).setup(lang.names(302), 0, "")
        menus.count = 5

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

    ''' <summary>
    ''' Derives each item's value text from config.record; menuactions calls it after every action
    ''' so the list reflects edits.
    ''' </summary>
    Public Sub menuupdate()
        With menus
            ' Mode text starts at lang.values(58), so mode 2 shows lang.values(60); printer text
            ' starts at 115 in the same way.
            .item(0).value = lang.values(58 + config.record.mode)
            .item(1).value = lang.values(115 + config.record.printer)
            ' For printer 1 a suffix is added: one text when no serial number is stored ("-"),
            ' another when a number is stored but no print handle is open.
            If config.record.printer = 1 Then
                If instrument.ftdiprintserialno = "-" Then
                    .item(1).value = .item(1).value & ", " & lang.values(171)
                ElseIf ftdi_print_handle = 0 Then
                    .item(1).value = .item(1).value & ", " & lang.values(152)
                End If
            End If
            ' Off (0) shows lang.values(7); otherwise format and destination are joined, e.g.
            ' limsformat 2 with limsdest 1 shows valuesLIMSFormat(2) & " -> " & valuesLIMSDest(1).
            If config.record.limsformat > 0 Then
                .item(2).value = valuesLIMSFormat(config.record.limsformat) & " -> " & valuesLIMSDest(config.record.limsdest)
            Else
                .item(2).value = lang.values(7)
            End If

            ' Bit 4 on the printer item is set in modes 0 and 2, and menuactions ignores select
            ' and up/down on any item carrying bit 4.
            If config.record.mode = 0 Then
                .item(1).flags = .item(1).flags Or 4
            ElseIf config.record.mode = 2 Then
                .item(1).flags = .item(1).flags Or 4
            Else
                ' Masks out bit 4 (and the top bit) in every other mode; e.g. flags 6 becomes 2.
                .item(1).flags = .item(1).flags And &H7FFFFFFB
            End If
        End With
    End Sub

    ''' <summary>
    ''' Acts on whatever menus.action holds: it runs the editor for the current item, then handles a
    ''' quit request, and finally restores and redraws the menu if the form stays open.
    ''' </summary>
    Public Sub menuactions()
        Dim menubackup As New classmenu
        Dim namebackup() As Byte = {}
        Dim l As Integer

        ' While disabled, neither timer's Tick can run menuactions again during the dialogs opened
        ' below; they are restarted at the end only when not quitting.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        With menus
            ' Menu state is saved before the dialogs, which may use the shared menus object, and
            ' is restored at the end when not quitting.
            .backupto(menubackup)

            ' Items carrying bit 4 (see menuupdate) get no select or up/down handling.
            If (.item(.curpos).flags And 4) = 0 Then
                If .action And classmenu.menuaction.selected Then
                    Select Case .item(.curpos).name
                        Case lang.names(46)
                            ' Offset 58 and count 6 match the range menuupdate uses for the mode
                            ' text.
                            alist.autolist(config.record.mode, .item(.curpos).name, 58, 6)
                        Case lang.names(39)
                            alist.autolist(config.record.printer, .item(.curpos).name, 115, 5)
                            If alist.action = classalist.actionresult.selected Then
                                ' Printer 1 needs a detected serial device; every other choice
                                ' takes the Else branch further down.
                                If config.record.printer = 1 Then
                                    Dim cancel As Boolean
                                    Dim selected As Boolean
                                    Dim portfound As Boolean
                                    Dim reselect As Boolean
                                    '
                                    selected = False
                                    ' Detection runs only when no print handle is open; an already
                                    ' open port counts as selected straight away.
                                    If ftdi_print_handle = 0 Then
                                        reselect = True
                                        cancel = False
                                        portfound = False
                                        ' All ports are closed and the stored serial number
                                        ' cleared, so the device is detected and assigned from
                                        ' scratch.
                                        ftdi_closeserialports(True, True, True)
                                        instrument.ftdiprintserialno = "-"
                                        ' The first prompt repeats for as long as any device is
                                        ' counted; reply 1 cancels the whole detection.
                                        While (ftdi.noofdevices("") > 0) And Not cancel
                                            If msgpopup.showdialog(.item(.curpos).name, lang.dialogsnext(586, 1), lang.keyrefsmuli(1, 0, 0, 0), 12, False, False, False, True, False, False, False) = 1 Then
                                                cancel = True
                                            End If
                                        End While
                                        '
                                        If Not cancel Then
                                            ' reselect forces at least one showing of the second
                                            ' prompt, which then repeats until exactly one device
                                            ' is counted or reply 1 cancels.
                                            reselect = True
                                            While ((ftdi.noofdevices("") <> 1) And Not cancel) Or reselect
                                                If msgpopup.showdialog(.item(.curpos).name, lang.dialogsnext(588, 1), lang.keyrefsmuli(1, 0, 0, 0), 13, False, False, False, False, True, False, False) = 1 Then
                                                    cancel = True
                                                End If
                                                reselect = False
                                            End While
                                        End If
                                        '
                                        If Not cancel Then
                                            Dim value() As Integer
                                            Dim valuesize As Integer = 0
                                            Dim data() As Byte
                                            Dim str As String
                                            '
                                            value = ftdi.finddevices({"US232R", "FT232R", "USB-RS232 Cable", "Chipi-X", "USB Null Modem Cable"})
                                            ReDim data(64)
                                            '
                                            If (value.Length = 1) Or (value.Length = 2) Then
                                                Dim ftStatus As FT_STATUS

                                                ' Fills data with a zero-terminated string; the text
                                                ' up to the first zero byte becomes str, the serial
                                                ' number used below.
                                                ftStatus = FT_ListDevices(0, data, &H40000001)
                                                If ftStatus = FT_STATUS.FT_OK Then
                                                    str = System.Text.Encoding.ASCII.GetString(data, 0, System.Array.IndexOf(data, CByte(0)))

                                                    Dim assigned As Boolean
                                                    assigned = False
                                                    ' If str is not assigned elsewhere, it is stored,
                                                    ' saved and the ports opened. Otherwise the current
                                                    ' assignment is shown; reply 8 clears it and the
                                                    ' loop retries, taking the number on the next pass.
                                                    ' Any other reply ends the loop with portfound still
                                                    ' False.
                                                    Do
                                                        If Not ftdi.alreadyassigned(str) Then
                                                            instrument.ftdiprintserialno = str
                                                            instrument.save()
                                                            ftdi_openserialports()
                                                            portfound = True
                                                            assigned = True
                                                        Else
                                                            If msgpopup.showdialog(.title, lang.dialogsnext(590, 1) & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) & _
                                                                                   "   • " & ftdi.alreadyassignedto(str), lang.keyrefsmuli(1, 0, 0, 9), 2, False, False, False, False, False, False, False) = 8 Then
                                                                ftdi.clearassignment(str)
                                                            Else
                                                                assigned = True
                                                            End If
                                                        End If
                                                    Loop Until assigned
                                                End If
                                            End If


                                            ' A nonzero handle after opening means the port is up;
                                            ' reply 8 to the confirmation marks it selected.
                                            ' Without a handle, message 558 is shown instead.
                                            If (ftdi_print_handle <> 0) Then
                                                If msgpopup.showdialog(.item(.curpos).name, lang.dialogsnext(556, 1), lang.keyrefsmuli(1, 0, 0, 16), 5, False, False, False, False, False, False, False) = 8 Then
                                                    selected = True
                                                End If
                                            Else
                                                msgpopup.showdialog(.item(.curpos).name, lang.dialogsnext(558, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
                                            End If
                                        End If
                                        ' A cancelled or unassigned detection falls back to
                                        ' printer 0.
                                        If Not portfound Then
                                            config.record.printer = 0
                                        End If
                                    Else
                                        selected = True
                                    End If

                                    ' The stored baud and word length are applied only when the
                                    ' port was confirmed or already open.
                                    If selected Then
                                        configureserial(config.record.printerbaud, config.record.printerwordlen)
                                        setSerialPorts()
                                    End If
                                Else
                                    ' Any choice other than 1, including 0, ends here. Choice 4
                                    ' first asks for an IP address, which is kept only when
                                    ' confirmed with enter.
                                    If config.record.printer = 4 Then
                                        ipaddressin.address = config.record.printeripaddress
                                        ipaddressin.title = lang.names(229)
                                        ipaddressin.caption = lang.names(226) & ":"
                                        ipaddressin.showdialog()
                                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                                            config.record.printeripaddress = ipaddressin.address
                                        End If
                                    End If
                                    ' The serial print port is closed, and the cleared serial
                                    ' number is saved.
                                    ftdi_closeserialports(False, True, False)
                                    instrument.ftdiprintserialno = "-"
                                    instrument.save()
                                End If
                            End If
                        Case lang.names(350)
                            ' Shows the format list again until it ends with quit. That quit only
                            ' leaves this loop, because .action is reset to none after the Select
                            ' Case, so the menu stays open.
                            Do
                                alist.title = lang.names(350)
                                ' The list position is limsformat + 1 because row 0 is an extra
                                ' entry that opens the CSV settings; e.g. limsformat 2 preselects
                                ' row 3.
                                alist.curpos = config.record.limsformat + 1
                                alist.topitem = 0
                                alist.items.Clear()
                                alist.items.Add(ChrW(1) & "i" & ChrW(2) & lang.names(409))
                                For l = 0 To valuesLIMSFormat.Count - 1
                                    alist.items.Add(valuesLIMSFormat(l))
                                Next
                                alist.showdialog("", "")
                                If alist.action = classalist.actionresult.selected Then
                                    If alist.curpos > 0 Then
                                        ' Rows 1 to 3 map back to limsformat 0 to 2.
                                        config.record.limsformat = alist.curpos - 1
                                        If config.record.limsformat > 0 Then
                                            Dim bytebackup As Byte
                                            '
                                            bytebackup = config.record.limsdest
                                            alist.autolistfromarray(config.record.limsdest, lang.names(351), valuesLIMSDest, False)
                                            If alist.action = classalist.actionresult.selected Then
                                                ' Destination 1 needs an IP address: entering it
                                                ' ends the loop, while cancelling restores the old
                                                ' destination and shows the format list again. Any
                                                ' other destination ends the loop at once.
                                                Select Case config.record.limsdest
                                                    Case 1
                                                        ipaddressin.title = lang.names(214)
                                                        ipaddressin.caption = lang.names(370)
                                                        ipaddressin.address = config.record.limsipaddress
                                                        ipaddressin.showdialog()
                                                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                                                            config.record.limsipaddress = ipaddressin.address
                                                            .action = classmenu.menuaction.quit
                                                        Else
                                                            config.record.limsdest = bytebackup
                                                        End If
                                                    Case Else
                                                        .action = classmenu.menuaction.quit
                                                End Select
                                            End If
                                        Else
                                            ' Format 0 needs no destination, so the loop ends.
                                            .action = classmenu.menuaction.quit
                                        End If
                                    Else
                                        ' Row 0 opens the CSV settings form; action none keeps the
                                        ' loop running, so the format list returns afterwards.
                                        MenuSetupRecordingCSV.ShowDialog()
                                        .action = classmenu.menuaction.none
                                    End If
                                ElseIf alist.action = classalist.actionresult.quit Then
                                    .action = classmenu.menuaction.quit
                                End If
                            Loop Until (.action = classmenu.menuaction.quit) Or (.quittomeasurementdisplay <> 0)
                        Case lang.names(34)
                            MenuSetupRecordingTrace.ShowDialog()
                        Case lang.names(302)
                            MenuSetupRecordingPorts.ShowDialog()
                    End Select

                    ' Clears whatever the branch set, so the menu stays open after any editor.
                    .action = classmenu.menuaction.none
                ' Up/down on the mode item steps config.record.mode within 0 to 5 without opening
                ' a list.
                ElseIf .action And (classmenu.menuaction.up Or classmenu.menuaction.down) Then
                    If .item(.curpos).name = lang.names(46) Then
                        togglesetting(config.record.mode, 0, 5, .action)
                    End If
                    .action = classmenu.menuaction.none
                End If
            End If

            '
            If .action And classmenu.menuaction.dma Then

                '
            ElseIf ((.action And classmenu.menuaction.quit) <> 0) Or .quittomeasurementdisplay Then
                ' Treated as a quit first; the checks below can turn it back into none.
                .action = classmenu.menuaction.quit
                ' Closing is refused when mode is neither 0 nor 2 and there is neither printer nor
                ' LIMS output, or when mode is 4 without a printer. E.g. mode 3, printer 0,
                ' limsformat 0 is refused by the first test. Mode 4, printer 0, limsformat 1
                ' passes the first test but fails the second. Mode 1, printer 0, limsformat 2
                ' closes. Comparison binds tighter than Not, so each test reads Not (mode = n).
                If Not config.record.mode = 0 _
                And Not config.record.mode = 2 _
                And config.record.printer = 0 _
                And config.record.limsformat = 0 Then
                    msgpopup.showdialog(lang.titles(57), lang.dialogs(381), lang.keyrefsmuli(0, 0, 0, 16), 2, False, False, False, False, False, False, False)
                    .action = classmenu.menuaction.none
                ElseIf config.record.mode = 4 And config.record.printer = 0 Then
                    msgpopup.showdialog(lang.titles(57), lang.dialogs(381), lang.keyrefsmuli(0, 0, 0, 16), 2, False, False, False, False, False, False, False)
                    .action = classmenu.menuaction.none
                Else
                    ' Only a real change is saved and logged.
                    If config.record.different(backuprecord) Then
                        config.record.save()
                        syslog.add(classsyslog.types.settings, "Record settings changed.")
                    End If
                    ' Setting DialogResult closes the form when it was shown with ShowDialog.
                    DialogResult = Windows.Forms.DialogResult.Cancel
                End If
            End If


            ' On anything but quit, the menu state is restored and the values refreshed, the
            ' header and menu are redrawn, and both timers resume. On quit the timers stay off.
            If .action <> classmenu.menuaction.quit Then
                .restorefrom(menubackup)
                menuupdate()
                screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

                .drawmenu(g)
                timerUpdateHeader.Enabled = True
                .kickIdleExit(timerIdleExit)
            End If

        End With
    End Sub
#End Region ' Setup 

#Region " Key Routines "
    ''' <summary>
    ''' Records the key in stats, resets the idle timer and lets menus interpret the character; any
    ''' nonzero action that results runs menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, Global.ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)

        menus.Menu_KeyPress(sender, e)
        If menus.action Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Function and arrow keys mimic the four soft keys: KeyDown only recolours the button, and the
    ''' matching KeyUp performs the press.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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

    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, Global.ADP400.stats.statskeyheld.notheld)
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
                    ' Left and right act only on an item whose flags carry bit 2.
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Full repaint: background, then frame, then menu items.
    ''' </summary>
    Private Sub MenuSetupRecording_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Saves the key statistics and releases the Graphics kept in g.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Soft key A quits through menuactions, so the exit checks and the save apply.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' B and C move the cursor and redraw directly, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    ''' <summary>
    ''' D selects the current item and runs its editor through menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub
#End Region ' Key Routines 

#Region " Buttons And Soft Keys "
    ''' <summary>
    ''' MouseDown only recolours the button; the press itself happens on MouseUp, which menu_KeyUp
    ''' also calls with e set to Nothing.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
#End Region ' Buttons And Soft Keys 

#Region " Timers "
    ''' <summary>
    ''' The header is redrawn with the current title on every tick.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Whatever action actionIdleExit leaves in menus is handled by menuactions like a key press,
    ''' so the same exit checks and saving apply.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
#End Region ' Timers 

#End Region ' Code 
End Class
