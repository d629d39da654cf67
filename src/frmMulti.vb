''' <summary>
''' A settings menu with three items: a sample duration, an interval and a Start entry that runs a
''' timed series of readings. It shares its menu state through globals.menus. Keys and the four soft
''' buttons set globals.menus.action, and menuactions then acts on it: it opens a number dialog for
''' a setting, or starts the run. For a run, it pauses the other data collection, waits for a fresh
''' reading and shows frmMultiResults modally, then restores everything and closes. setuptext builds
''' the item list, and menuupdate turns the config values into the text shown beside each item, so
''' both must run before the menu is drawn.
''' </summary>
Public Class frmMulti

#Region "stuff"

    ''' <summary>
    ''' Records this form's key presses under the form's ToString name; the record is written out
    ''' only when the form closes.
    ''' </summary>
    Dim stats As New stats.classStatsForm(Me.ToString)

    ''' <summary>
    ''' One bitmap, 480 wide and globals.headerheight high, is redrawn on every timer tick and put
    ''' back into picboxHeaderInfo, rather than making a new image each time.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)

#End Region

    ''' <summary>
    ''' setuptext must run before the first header draw, because the header is drawn from
    ''' labTitle.Text, which setuptext fills. The timer is enabled only after that first manual
    ''' draw.
    ''' </summary>
    Private Sub frmMulti_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'stuff that will be moved into form designer
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        'the background colour
        Me.BackColor = globals.backgroundcolour

        'and set up languaging
        setuptext(True)

        'update the header
        timerUpdateHeader_Tick(sender, e)

        'tick can start now
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Acts on the action left in globals.menus and then redraws, unless the action ended as quit.
    ''' </summary>
    Public Sub menuactions()

        ' Holds a copy of the menu, because the dialogs and the results form opened below can
        ' replace the shared menu; it is restored before redrawing.
        Dim lastmenu As New classmenu
        Dim g As Graphics

        ' The header timer is stopped while dialogs run. It is re-enabled at the end only if the
        ' form is not quitting.
        timerUpdateHeader.Enabled = False

        'backup last menu
        globals.menus.backupto(lastmenu)

        'bodge so can access protection levels
        Dim cont As Boolean
        Dim datestring As String

        ' Items flagged novalue are not handled here, and neither are actions that are neither a
        ' selection nor up/down.
        If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.novalue) = 0 Then
            If (globals.menus.action And classmenu.menuaction.selected) Then

                'based on selection display a new menu
                Select Case globals.menus.item(globals.menus.curpos).name

                    ' Items are matched by their displayed language text, so these cases must use
                    ' the same lang entries as setuptext. The duration dialog is given the current
                    ' setting and limits of 0 to 1440.
                    Case globals.lang.names(331)
                        'duration
                        globals.numin.showdialoglimitedrange(globals.menus.item(globals.menus.curpos).name + " (" + globals.lang.names(332).TrimStart(" ".ToCharArray) + ")", globals.lang.names(101), globals.config.record.multiduration, classnumin.inputflag.noenter, globals.lang.dialogsnext(576, 1), classnumin.states.onekeypress, classnumin.states.onekeypress, 0, 1440, False)
                        ' Clears the note after the duration dialog; the interval dialog below
                        ' passes an empty note.
                        globals.numin.note = ""

                        ' Setting the action to none skips both the quit branch and the close, so
                        ' the menu is restored and redrawn with the new value.
                        globals.menus.action = classmenu.menuaction.none

                    ' Interval dialog, limited to the range 2 to 300.
                    Case globals.lang.names(295)
                        'interval
                        globals.numin.showdialoglimitedrange(globals.menus.item(globals.menus.curpos).name + " (" + globals.lang.names(205).TrimStart(" ".ToCharArray) + ")", globals.lang.names(101), globals.config.record.multiinterval, classnumin.inputflag.noenter, "", classnumin.states.onekeypress, classnumin.states.onekeypress, 2, 300, False)

                        globals.menus.action = classmenu.menuaction.none

                    ' Start runs only if cont is still True after the USB and printer checks.
                    Case globals.lang.keyrefs(49)
                        'start measuring and store results
                        cont = True

                        ' With limsdest 2, exactly one USB disk must be present. Zero, or two or
                        ' more, shows a popup and blocks the start.
                        If globals.config.record.limsdest = 2 Then
                            'test if usb drive present
                            If usbdisk.noofusbdisks(True) <> 1 Then
                                globals.msgpopup.showdialog(globals.lang.names(214), globals.lang.dialogsnext(514, 1), _
                                    globals.lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), _
                                      3, False, False, False, False, False, False, False)
                                cont = False
                            End If
                        End If

                        'open a connection to the printer
                        If globals.config.record.printer = 1 Or globals.config.record.printer = 4 Or _
                            globals.config.record.printer = 2 Then
                            'connect
                            If Not openprinterconnection(0, Nothing) Then cont = False
                        End If

                        ' If either check failed, the action stays "selected": the form stays open
                        ' and the menu is simply redrawn.
                        If cont Then

                            ' Takes the date and time of the current result as a string, so the
                            ' loop below can tell when a new reading has arrived.
                            datestring = optics.result.vdate + optics.result.time

                            ' Other data collection is paused for the whole run and resumed only
                            ' after frmMultiResults closes.
                            globals.rfmcollectdata.pause = True

                            ' Asks the sensor for a new reading and unpauses it. These three flags
                            ' are reversed in the same order after the run.
                            polsensor.pol.forcenew = True
                            polsensor.pol.pause = False
                            polsensor.pol.dontcfrpause = True

                            ' Under cfr protection the current result is marked as not read, so a
                            ' buffered result is not taken as the first reading.
                            If globals.users.protectionlevel = classusers.protectionlevels.cfr Then
                                'set result to not saved so dont get results from buffer
                                optics.result.saved = optics.enumsaved.noreading
                            End If

                            'wait for date to change
                            Do While optics.result.vdate + optics.result.time = datestring
                                ' Polls every 100 ms with no timeout, so the form waits until the
                                ' result's date or time string changes.
                                Threading.Thread.Sleep(100)
                            Loop

                            'measure loop
                            frmMultiResults.ShowDialog()

                            polsensor.pol.forcenew = False
                            polsensor.pol.pause = True
                            polsensor.pol.dontcfrpause = False

                            globals.rfmcollectdata.pause = False

                            ' After a run the action becomes quit, so the config is saved and this
                            ' form closes.
                            globals.menus.action = classmenu.menuaction.quit

                        End If

                End Select

            ElseIf (globals.menus.action And (classmenu.menuaction.up Or classmenu.menuaction.down)) Then
                ' Plain navigation needs no handling beyond the redraw below.
                globals.menus.action = classmenu.menuaction.none
            End If
        End If

        ' The dma branch is tested first, so an action that has both bits set does not quit.
        If (globals.menus.action And classmenu.menuaction.dma) Then

        ElseIf (globals.menus.action And classmenu.menuaction.quit) Then
            'quit
            'save config options
            globals.config.record.save()
            'and exit
            Me.DialogResult = DialogResult.Cancel
        End If

        ' Exact comparison: only a pure quit action skips the restore and redraw.
        If Not (globals.menus.action = classmenu.menuaction.quit) Then
            'restore last menu		
            globals.menus.restorefrom(lastmenu)

            ' The values are refreshed after the restore, so settings changed in a dialog appear
            ' in the redrawn menu.
            menuupdate()

            'draw menu
            g = Me.CreateGraphics
            globals.menus.drawmenu(g)
            g.Dispose()

            timerUpdateHeader.Enabled = True
        End If

    End Sub

    'SETUP MENU STRUCTURE AND LANGUAGE
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        'create menu structure
        If init Then
            'clear the menu before we start
            globals.menus.clear(True)
        End If

        'menu title
        globals.menus.title = globals.lang.names(145)

        '2. sample duration    time	0.23.59 -> 0
        globals.menus.item(0).setup(globals.lang.names(331), 1, "")

        '5. time between         time	0 (5 minutes)	0.23.59	
        globals.menus.item(1).setup(globals.lang.names(295), 1, "")

        '10. Start              enter
        globals.menus.item(2).setup(globals.lang.keyrefs(49), 0, "")

        'menu length alter if change length of menu
        globals.menus.count = 3

        'display stuff
        labTitle.Font = globals.stdfont
        ' The title label also feeds the header drawn by the timer.
        labTitle.Text = globals.menus.title

        'update the values within the menu
        menuupdate()


    End Sub

    ''' <summary>
    ''' A duration of 0 shows lang.values(5) instead of a number. For example, 30 shows "30"
    ''' followed by names(332). The interval is always shown as its number followed by names(205).
    ''' </summary>
    Public Sub menuupdate()

        'maxtime
        'cycletime
        If globals.config.record.multiduration = 0 Then
            globals.menus.item(0).value = globals.lang.values(5)
        Else
            globals.menus.item(0).value = globals.config.record.multiduration.ToString + globals.lang.names(332)
        End If

        'maxtime
        'cycletime
        globals.menus.item(1).value = globals.config.record.multiinterval.ToString + globals.lang.names(205)

    End Sub

    ''' <summary>
    ''' The shared menu turns the key into an action; any nonzero action then goes to menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        Call stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        globals.menus.Menu_KeyPress(sender, e)

        If globals.menus.action Then menuactions()

    End Sub

    ''' <summary>
    ''' Only changes the soft-button colours. The action happens on key release in menu_KeyUp, as
    ''' with a mouse press.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' Synthetic left-button event arguments at (0,0), passed to the mouse handlers, which do
        ' not read them.
        Dim me2 As New windows.forms.mouseeventargs(windows.forms.MouseButtons.Left, 0, 0, 0, 0)

        'code stolen from keypress to emulate mouse

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, me2)
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseDown(sender, me2)
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseDown(sender, me2)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, me2)
        End Select

    End Sub

    ''' <summary>
    ''' When True, the next key release is swallowed and the flag is cleared, so no action is fired
    ''' for it.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Dim me2 As New windows.forms.mouseeventargs(windows.forms.MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then

            Call stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Call picboxSoftA_MouseUp(sender, me2)
                Case Keys.F2, Keys.Up
                    Call picboxSoftB_MouseUp(sender, me2)
                Case Keys.F3, Keys.Down
                    Call picboxSoftC_MouseUp(sender, me2)
                Case Keys.F4, Keys.Enter
                    Call picboxSoftD_MouseUp(sender, me2)
                Case Keys.Left
                    ' Left and Right act only when the current item carries the left flag.
                    If globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.left Then
                        globals.menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.left Then
                        globals.menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' Soft button A and Escape quit, which saves the config and closes the form.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Up moves the selection and redraws at once, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Up()
        Dim g As Graphics = Me.CreateGraphics()
        globals.menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Down()
        Dim g As Graphics = Me.CreateGraphics()
        globals.menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' The press only changes the colour; the action fires on release in the matching MouseUp.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The button labels come from keyrefs 1, 6, 7 and 8 for A to D.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        globals.drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header from the current title into the shared bitmap.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Clears the form, draws the frame, then draws the menu on top.
    ''' </summary>
    Private Sub frmMulti_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        'draw the background
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        'redraw menu
        globals.menus.drawmenu(e.Graphics)
    End Sub


    ''' <summary>
    ''' Saves the key statistics gathered while the form was open.
    ''' </summary>
    Private Sub frmMulti_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Me.stats.save()
    End Sub

End Class
