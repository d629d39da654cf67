' Runs the service tools menu screen, whose eight entries open dialogs, pick lists, an external
' program or a settings routine. Soft buttons and keys both feed the shared menus object: key
' events are turned into the button MouseDown/MouseUp handlers, MouseUp runs the matching Click,
' and Click either moves the cursor and redraws or sets menus.action and calls menuactions.
' menuactions snapshots menus, pauses the header timer and runs the chosen entry. Unless the
' action is a quit, it then restores the snapshot, rebuilds the items with setuptext and
' menuupdate, redraws and restarts the timer. menuupdate fills in flags and values from live
' settings, so it must run after setuptext has set the items up.
Imports System.Threading

Public Class MenuServiceTools

    ''' <summary>
    ''' The position of each name is the index used both ways for config.service.debugmode:
    ''' menuupdate reads debugmodes(debugmode), and the Debug Mode list writes the chosen index
    ''' straight back, so this order has to follow the debugmodes enum values.
    ''' </summary>
    Dim debugmodes() As String = {"off", "reading", "peltier comm", "peltier sd", "software dev", "usb activesync"}
    ''' <summary>
    ''' A single bitmap is redrawn in place by every header timer tick and then assigned to the
    ''' header picture box.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    'relating to remote display
    Public remotedispenabled As Integer = 0

    Private process_remotedisp As System.Diagnostics.Process

    ''' <summary>
    ''' When set, the next key-up is swallowed and the flag is cleared, so that release triggers no
    ''' button action.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceTools_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'layout screen
        Call LayoutStdObjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        'brush colors and dash styles
        Me.BackColor = backgroundcolour

        'set up text
        Call setuptext(True)
        ' Draws the header once straight away, so it shows before the timer's first tick.
        Call timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    Public Sub menuupdate()
        'peltier check unavailable when no peltier is fitted
        menus.item(1).flags = 4 * (1 - (instrument.usepeltier And 1))

        ' Shows the current debug mode name; the stored mode must be between 0 and 5, or the array
        ' lookup fails.
        menus.item(4).value = debugmodes(config.service.debugmode)

        'displays the value of remotedispenabled
        menus.item(7).value = lang.values(0 + remotedispenabled)

    End Sub

    Public Sub menuactions()
        Dim submenu As New classmenu
        Dim success As Integer
        ' The header timer stays off while a dialog or list runs, and is turned back on only on
        ' the non-quit path at the end.
        timerUpdateHeader.Enabled = False
        ' Keeps a copy of the menu state from before the action; it is put back further down
        ' unless the action is a quit.
        menus.backupto(submenu)

        ' Items flagged disabled by menuupdate skip every action, including left/right.
        If (menus.item(menus.curpos).flags And 4) = 0 Then

            If (menus.action And classmenu.menuaction.selected) <> 0 Then

                Select Case menus.curpos
                    Case 0
                        MenuServiceToolsRawdata.ShowDialog()
                    Case 1
                        ' peltier check
                        MenuServiceToolsPeltiercheck.ShowDialog()
                    Case 2
                        ' peltier cycle test
                        Dim arrresult(1) As String
                        arrresult(0) = "Peltier Cycle Test"
                        arrresult(1) = "Peltier Performance Test"
                        Dim arrresab As Integer = 0

                        ' arrresab is both the starting selection and the result: 0 opens the
                        ' cycle test and 1 opens the performance test, and only when the list was
                        ' confirmed.
                        alist.autolistfromarray(arrresab, "Peltier Performance", arrresult, False)
                        If alist.action = classalist.actionresult.selected Then
                            If arrresab = 0 Then
                                MenuServiceToolsPeltiercycle.ShowDialog()
                            ElseIf arrresab = 1 Then
                                MenuServiceToolsPeltierPerformance.ShowDialog()
                            End If
                        End If

                    Case 3
                        ' record service / inspection done
                        MenuServiceToolsRecordservice.ShowDialog()
                    Case 4
                        ' Holds the mode from before the change, so the ethernet and USB branches
                        ' can put it back once they have done their work.
                        Dim tempdebugmode As classconfig.classservice.debugmodes
                        tempdebugmode = config.service.debugmode

                        success = config.service.debugmode
                        'debug reading
                        alist.autolistfromarray(success, menus.item(menus.curpos).name, debugmodes, False)
                        ' The list's index is written to the setting whether or not the list was
                        ' confirmed; it is saved only inside the selected branch below.
                        config.service.debugmode = CByte(success)
                        If alist.action = classalist.actionresult.selected Then
                            If config.service.debugmode = classconfig.classservice.debugmodes.peltiercomm Then
                                ftdi.commwrite(ftdi_com_handle, tec.outputpeltierdebugheader)
                            ElseIf config.service.debugmode = classconfig.classservice.debugmodes.softwaredev Then
                                'open connection.
                                Dim proc As Process
                                proc = Process.Start("conmanclient2.exe", "") 'tell windows to start the executable
                                ' Gives the first program a second before the second one is
                                ' started.
                                Thread.Sleep(1000)
                                proc = Process.Start("cmaccept.exe", "") 'tell windows to start the executable
                                Dim Answer As Integer = msgpopup.showdialog("System Message", "Software development over ethernet enabled." & vbCrLf & "IP Address: " & GetIPv4Address(), "Quit", 2, False, False, False, False, False, False, False)
                                'set back as debug mode isnt off, so it doesnt disable flowpath.
                                config.service.debugmode = tempdebugmode

                                ' An answer of 4 starts the service and 8 stops it; any other
                                ' answer does neither.
                                Dim Answer2 As Integer = msgpopup.showdialog("System Message", "Start/Stop Windows Telnet service?", "Quit,,Start,Stop", 4, False, False, False, False, False, False, False)
                                If Answer2 = 4 Then
                                    Call telnetservicestart()
                                ElseIf Answer2 = 8 Then
                                    Call telnetservicestop()
                                End If

                            ElseIf config.service.debugmode = classconfig.classservice.debugmodes.usbactivesync Then
                                ' Offers a two-way choice and stores the chosen index directly in
                                ' activesyncenabled.
                                alist.autolist(config.service.activesyncenabled, "Enable USB ActiveSync?", 2, 2)
                                If alist.action = classalist.actionresult.selected Then
                                    'ask the question before setting the display header on 
                                    If config.service.activesyncenabled = 1 Then
                                        Dim Answer As Integer = msgpopup.showdialog("System Message", "This will change the function of the USB B port.  Please remember to disable USB ActiveSync after using.  Are you sure you want to enable this?", "Quit,,Yes,No", 3, False, False, False, False, False, False, False)
                                        ' Any answer other than MsgBoxResult.Retry turns the
                                        ' option back off, so it stays on only after that exact
                                        ' answer.
                                        If Answer <> MsgBoxResult.Retry Then
                                            config.service.activesyncenabled = 0
                                        End If
                                    End If
                                End If
                                ' Only activesyncenabled changes here; the debug mode goes back to
                                ' what it was before the list.
                                config.service.debugmode = tempdebugmode
                            End If

                            ' Saving happens for every confirmed choice, including the reading and
                            ' peltier comm modes, which keep the new mode.
                            config.service.save(False)
                        End If

                    Case 5
                        'delay for longer
                        MenuServiceToolsDefault.deflevel = 3
                        'default
                        MenuServiceToolsDefault.ShowDialog()

                    Case 6

                        ' The hardware is closed through the DLL before the external test program
                        ' is launched.
                        Declare_RFM340_DLL.Hardware_Close()
                        RunAndShell.RunProgram("\SDMemory\Tools\", "Hardware-Test.exe")


                    Case 7
                        backuprestoresettings()


                End Select
                ' Clearing the action here makes the restore-and-redraw block below run.
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And 12) <> 0 Then
                Dim curmenupos As Integer
                curmenupos = menus.curpos
                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.dma) <> 0 Then
        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' Setting DialogResult closes the form when it was opened with ShowDialog.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' Only an action of exactly quit skips restoring, redrawing and restarting the header
        ' timer.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(submenu)
            'change status
            setuptext(False)
            Call menuupdate()
            Dim grafx As Graphics = Me.CreateGraphics()
            menus.drawmenu(grafx)
            grafx.Dispose()
            timerUpdateHeader.Enabled = True
        End If

    End Sub


#Region "Override Functions"


    ''' <summary>
    ''' The item order here fixes the Select Case indices in menuactions, and count must match it.
    ''' This also runs after every handled action; only init sets curpos and toppos back to 0, so
    ''' the position restorefrom put back stays.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)

        'set up text

        menus.dma = "9137"
        menus.title = "Service Tools"
        menus.item(0).setup("Live Raw Data...", 0, "")
        menus.item(1).setup("Peltier Check", 0, "")
        menus.item(2).setup("Peltier Performance", 0, "")
        menus.item(3).setup("Record Service / Inspection", 0, "")
        ' The "tbc" value is a placeholder that menuupdate, called at the end of this routine,
        ' replaces with the current debug mode name.
        menus.item(4).setup("Debug Mode", 1, "tbc")
        menus.item(5).setup("Default...", 0, "")
        menus.item(6).setup("Hardware Tests", 0, "")
        menus.item(7).setup("Internal Backup/Restore Settings", 0, "")

        If init Then
            menus.toppos = 0
            menus.curpos = 0
        End If
        ' Items 0 to 7 are set up above, so this count of 8 must change along with the item list.
        menus.count = 8

        'default font
        labTitle.Font = stdfont

        labTitle.Text = menus.title


        Call menuupdate()


    End Sub


    ''' <summary>
    ''' menus interprets the key and sets action; menuactions runs only when that leaves something
    ''' other than none.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            Call menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Key presses are routed to the soft buttons' MouseDown handlers, so the buttons show as
    ''' pressed while the key is held; the dummy mouse event carries no position.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        'needed to convert to buttons
        Dim mouse_event As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                'cancel
                Call picboxSoftA_MouseDown(sender, mouse_event)
            Case Keys.F2, Keys.Up
                'up
                Call picboxSoftB_MouseDown(sender, mouse_event)
            Case Keys.F3, Keys.Down
                'down
                Call picboxSoftC_MouseDown(sender, mouse_event)
            Case Keys.F4, Keys.Enter
                'select
                Call picboxSoftD_MouseDown(sender, mouse_event)
        End Select

    End Sub

    ''' <summary>
    ''' Releases go to the MouseUp handlers, which restore the button colour and run the button's
    ''' action.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        'needed to convert to buttons
        Dim mouse_event As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If Me.buttonheld = False Then

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    'cancel
                    Call picboxSoftA_MouseUp(sender, mouse_event)
                Case Keys.F2, Keys.Up
                    'up
                    Call picboxSoftB_MouseUp(sender, mouse_event)

                Case Keys.F3, Keys.Down
                    'down
                    Call picboxSoftC_MouseUp(sender, mouse_event)

                Case Keys.F4, Keys.Enter
                    'select
                    Call picboxSoftD_MouseUp(sender, mouse_event)
                Case Keys.Left
                    'allows movement within a list
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        Call menuactions()
                    End If
                Case Keys.Right
                    'allows movement within a list
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        Call menuactions()
                    End If
            End Select
        Else
            Me.buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' Soft A has no Handles clause; it runs from picboxSoftA_MouseUp, so quitting happens on
    ''' release.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'cancel
        menus.action = classmenu.menuaction.quit
        Call menuactions()

    End Sub

    ''' <summary>
    ''' Up only moves the cursor and redraws; it never calls menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'up
        menus.Menu_Up()

        'update screen
        Dim grafx As Graphics
        grafx = Me.CreateGraphics()
        menus.drawmenu(grafx)
        grafx.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'down
        menus.Menu_Down()

        'update screen
        Dim grafx As Graphics
        grafx = Me.CreateGraphics()
        menus.drawmenu(grafx)
        grafx.Dispose()
    End Sub

    ''' <summary>
    ''' Select, whether from the button or from F4/Enter, goes through menuactions like every other
    ''' action.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'select
        menus.action = classmenu.menuaction.selected
        Call menuactions()

    End Sub

    'buttons

    'a
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Restoring the colour first means the button shows as released before any dialog the
        ' action opens.
        Call picboxSoftA_Click(sender, e)

    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)

    End Sub

    'b
    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    'c
    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    'd
    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)

    End Sub

    ''' <summary>
    ''' The header is drawn from the title label's text, which setuptext fills from menus.title.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

#End Region

    ''' <summary>
    ''' Painting clears the form to its back colour and draws the frame before the menu, so the menu
    ''' sits on top.
    ''' </summary>
    Private Sub MenuServiceTools_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
End Class
