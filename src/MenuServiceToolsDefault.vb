''' <summary>
''' Lets a service user choose which groups of settings and stored data to reset to defaults, and
''' performs the reset on leaving the screen. Keys and soft buttons feed the MouseDown/MouseUp/Click
''' handlers, which set the shared menus.action and call menuactions. menuactions edits the
''' defgroups bitmask, then rebuilds and redraws the menu through setuptext and menuupdate. Two menu
''' levels reuse the five items of the global menu: the top level holds four groups plus an entry
''' into a submenu of five more. Quitting the top level with any bit set runs carryoutdefault, which
''' asks for confirmation, reinitialises each chosen group and closes the form.
''' </summary>
Public Class MenuServiceToolsDefault

    ''' <summary>
    ''' Group captions, filled on load. Index i names the group whose bit is 1 &lt;&lt; i (0 calib,
    ''' 1 data, 2 method, 3 users, 4 reading, 5 recording, 6 system, 7 constants, 8 instrument).
    ''' carryoutdefault relies on this order when listing the chosen groups.
    ''' </summary>
    Private groupnames(9) As String
    ''' <summary>
    ''' Choice texts for the selection list. Index 0 is no and index 1 is yes, so the list position
    ''' chosen can be used directly as the bit value.
    ''' </summary>
    Private noyes(1) As String

    Private presetmenuindex As Integer = 23

    ''' <summary>
    ''' 0 while the top-level menu is shown, 1 while the five-item submenu is shown. It selects both
    ''' the captions in setuptext and the bit mapping in menuupdate and menuactions.
    ''' </summary>
    Private menulevel As Byte
    ''' <summary>
    ''' Bitmask of the groups marked for defaulting, built from the DEF_ flags below. It restarts at
    ''' 0 on each load, so nothing is marked when the screen opens.
    ''' </summary>
    Private defgroups As Integer = 0

    ''' <summary>
    ''' Set from outside this class. setuptext uses it as the top-level item count, which limits how
    ''' many of the five top-level entries the menu holds.
    ''' </summary>
    Public deflevel As Integer
    ''' <summary>
    ''' Header image that is redrawn in place on every timer tick and then shown in
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' One bit per group, in the same order as groupnames. The five submenu groups (METHOD to
    ''' SYSTEM) are bits 2 to 6, so submenu item n maps to 1 &lt;&lt; (n + 2).
    ''' </summary>
    Private Const DEF_CALIB = 1
    Private Const DEF_DATA = 2
    Private Const DEF_METHOD = 4
    Private Const DEF_USERS = 8
    Private Const DEF_READING = 16
    Private Const DEF_RECORDING = 32
    Private Const DEF_SYSTEM = 64
    Private Const DEF_CONSTS = 128
    Private Const DEF_INSTR = 256

    ''' <summary>
    ''' Set from outside this class. When it is true, the next KeyUp is consumed without acting and
    ''' the flag is cleared.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceToolsDefault_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Lays out the four soft buttons, the title and the header box in the shared layout. The
        ' header colour set below marks this as a danger screen.
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        'set name of menu
        groupnames(0) = lang.names(1)
        groupnames(1) = lang.names(278)
        groupnames(2) = lang.names(147)
        groupnames(3) = lang.names(167)
        groupnames(4) = lang.names(17)
        groupnames(5) = lang.names(301)
        groupnames(6) = lang.names(18)
        groupnames(7) = lang.names(103)
        groupnames(8) = lang.names(105)

        ' lang.values(2) and lang.values(3) are the same no/yes texts that menuupdate reaches by
        ' adding 0 or 1 to 2.
        noyes(0) = lang.values(2)       'no
        noyes(1) = lang.values(3)       'yes

        ' Both the selection and the menu level are reset on every load, so earlier choices are
        ' not carried over.
        defgroups = 0

        menulevel = 0

        globalheadercolour = COLOUR_HEADER_DANGER

        'set-up menu
        setuptext(True)
        ' Draws the header once at once, so it does not stay blank until the first timer tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Writes each visible item's no/yes value from defgroups. (defgroups And bit) / bit gives 0 or
    ''' 1, which is added to 2 to index lang.values. For example, defgroups = 3 gives lang.values(3)
    ''' for both calib and data.
    ''' </summary>
    Public Sub menuupdate()

        If menulevel = 0 Then

            menus.item(0).value = lang.values(2 + (defgroups And DEF_CALIB) / DEF_CALIB)
            menus.item(1).value = lang.values(2 + (defgroups And DEF_DATA) / DEF_DATA)
            ' The submenu entry shows lang.values(3) when any of its five groups is marked and
            ' lang.values(7) when none is. The value 124 is the sum of those five bits.
            If (defgroups And (DEF_METHOD + DEF_USERS + DEF_READING + DEF_RECORDING + DEF_SYSTEM)) > 0 Then
                menus.item(2).value = lang.values(3)
            Else
                menus.item(2).value = lang.values(7)
            End If
            menus.item(3).value = lang.values(2 + (defgroups And DEF_CONSTS) / DEF_CONSTS)
            menus.item(4).value = lang.values(2 + (defgroups And DEF_INSTR) / DEF_INSTR)

        Else

            Dim ind As Integer

            ' Submenu item ind maps to bit 1 << (ind + 2). For example, ind 1 gives 8 (users) and
            ' ind 4 gives 64 (system).
            For ind = 0 To 4
                menus.item(ind).value = lang.values(2 + (defgroups And (1 << (ind + 2))) / (1 << (ind + 2)))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Handles the action stored in menus.action for the current item. Select opens a no/yes list,
    ''' Left/Right toggles the item's bit, and quit either runs the reset and closes the form (top
    ''' level) or returns to the top level (submenu). Afterwards the menu is rebuilt and redrawn
    ''' unless the action is still quit.
    ''' </summary>
    Public Sub menuactions()

        Dim tempmenu As New classmenu
        Dim groupind As Byte = 0
        Dim temp As Integer
        Dim tempnames(1) As String

        ' The header timer is paused while the menu is changed and redrawn. It is restarted only
        ' on the redraw path at the end.
        timerUpdateHeader.Enabled = False

        If menulevel = 0 Then

            'standard item, not heading not back
            If (menus.item(menus.curpos).flags And 4) = 0 Then

                'select
                If menus.action And classmenu.menuaction.selected Then
                    ' Item 2 is the submenu entry and has no bit of its own. Selecting it switches
                    ' the level, and setuptext(True) clears the menu and reloads it with the
                    ' submenu captions.
                    If menus.curpos = 2 Then
                        menulevel = 1
                        setuptext(True)
                    Else
                        alist.title = menus.item(menus.curpos).name
                        ' Reads the item's current bit as 0 or 1 and uses it as the list's
                        ' starting position, so the list opens on the current no/yes value.
                        If menus.curpos = 0 Then
                            temp = (defgroups And DEF_CALIB) / DEF_CALIB
                        ElseIf menus.curpos = 1 Then
                            temp = (defgroups And DEF_DATA) / DEF_DATA
                        ElseIf menus.curpos = 3 Then
                            temp = (defgroups And DEF_CONSTS) / DEF_CONSTS
                        ElseIf menus.curpos = 4 Then
                            temp = (defgroups And DEF_INSTR) / DEF_INSTR
                        End If
                        alist.autolistfromarray(temp, menus.item(menus.curpos).name, noyes, False)
                        ' The bit is changed only when the list ends with a selection. The
                        ' selected position (0 no, 1 yes) times the flag clears or sets it. VB's
                        ' Not binds tighter than And, which binds tighter than Or, so the
                        ' expression is (defgroups And Not flag) Or (pos * flag).
                        If alist.action = classalist.actionresult.selected Then
                            If menus.curpos = 0 Then
                                defgroups = defgroups And Not DEF_CALIB Or (alist.curpos * DEF_CALIB)
                            ElseIf menus.curpos = 1 Then
                                defgroups = defgroups And Not DEF_DATA Or (alist.curpos * DEF_DATA)
                            ElseIf menus.curpos = 3 Then
                                defgroups = defgroups And Not DEF_CONSTS Or (alist.curpos * DEF_CONSTS)
                            ElseIf menus.curpos = 4 Then
                                defgroups = defgroups And Not DEF_INSTR Or (alist.curpos * DEF_INSTR)
                            End If
                        End If
                        menus.action = classmenu.menuaction.none
                    End If

                ElseIf menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then
                    If menus.curpos = 0 Then
                        ' Toggles one bit by clearing it and then Or-ing back the old value Xor 1.
                        ' For example, defgroups 5 becomes 4 on a calib toggle, and toggling again
                        ' gives 5.
                        defgroups = (defgroups And Not DEF_CALIB) Or (((defgroups And DEF_CALIB) / DEF_CALIB Xor 1) * DEF_CALIB)
                    ElseIf menus.curpos = 1 Then
                        defgroups = (defgroups And Not DEF_DATA) Or (((defgroups And DEF_DATA) / DEF_DATA Xor 1) * DEF_DATA)
                    ElseIf menus.curpos = 3 Then
                        defgroups = (defgroups And Not DEF_CONSTS) Or (((defgroups And DEF_CONSTS) / DEF_CONSTS Xor 1) * DEF_CONSTS)
                    ElseIf menus.curpos = 4 Then
                        defgroups = (defgroups And Not DEF_INSTR) Or (((defgroups And DEF_INSTR) / DEF_INSTR Xor 1) * DEF_INSTR)
                    End If
                    ' Clearing the action here keeps the later quit test and the final redraw test
                    ' from seeing the left/right action.
                    menus.action = classmenu.menuaction.none
                End If

                'fwd
                If (menus.action And classmenu.menuaction.dma) Then

                ElseIf menus.action And classmenu.menuaction.quit Then
                    'back
                    If defgroups Then
                        ' Any non-zero mask counts as true, so the reset runs only when at least
                        ' one group is marked. carryoutdefault depends on this to build a
                        ' non-empty group list.
                        syslog.add(classsyslog.types.action, "Default (" + defgroups.ToString + ") executed.")
                        carryoutdefault()
                    End If

                    ' The form closes with Cancel whether or not a reset was carried out.
                    ' menus.action stays quit, so the redraw at the end is skipped.
                    Me.DialogResult = DialogResult.Cancel

                End If

                ' Reloads the captions of the current level without clearing the menu, then
                ' refreshes the no/yes values.
                setuptext()

                menuupdate()

            End If

        Else    'menu level>0

            'standard item
            If (menus.item(menus.curpos).flags And 4) = 0 Then

                'select
                If menus.action And classmenu.menuaction.selected Then
                    ' At the submenu level the bit comes from the cursor position. For example,
                    ' curpos 3 tests 1 << 5 = 32 (recording).
                    temp = ((defgroups And (1 << (menus.curpos + 2))) / (1 << (menus.curpos + 2)))
                    alist.autolistfromarray(temp, menus.item(menus.curpos).name, noyes, False)
                    If alist.action = classalist.actionresult.selected Then
                        ' Same clear-then-set step as the top level, using the computed bit and
                        ' the chosen list position.
                        defgroups = (defgroups And Not (1 << (menus.curpos + 2))) Or (alist.curpos * (1 << (menus.curpos + 2)))
                    End If
                    menus.action = classmenu.menuaction.none

                    'cycle or cursor either direction
                ElseIf menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then
                    If menus.curpos = 0 Then
                        ' Each submenu position toggles its own flag: positions 0 to 4 map to
                        ' METHOD, USERS, READING, RECORDING and SYSTEM, which matches 1 << (curpos
                        ' + 2).
                        defgroups = (defgroups And Not DEF_METHOD) Or (((defgroups And DEF_METHOD) / DEF_METHOD Xor 1) * DEF_METHOD)
                    ElseIf menus.curpos = 1 Then
                        defgroups = (defgroups And Not DEF_USERS) Or (((defgroups And DEF_USERS) / DEF_USERS Xor 1) * DEF_USERS)
                    ElseIf menus.curpos = 2 Then
                        defgroups = (defgroups And Not DEF_READING) Or (((defgroups And DEF_READING) / DEF_READING Xor 1) * DEF_READING)
                    ElseIf menus.curpos = 3 Then
                        defgroups = (defgroups And Not DEF_RECORDING) Or (((defgroups And DEF_RECORDING) / DEF_RECORDING Xor 1) * DEF_RECORDING)
                    ElseIf menus.curpos = 4 Then
                        defgroups = (defgroups And Not DEF_SYSTEM) Or (((defgroups And DEF_SYSTEM) / DEF_SYSTEM Xor 1) * DEF_SYSTEM)
                    End If

                    menus.action = classmenu.menuaction.none

                End If

                'fwd
                If (menus.action And classmenu.menuaction.dma) Then

                    'back
                ElseIf menus.action And classmenu.menuaction.quit Then
                    ' Quit in the submenu only goes back a level. It places the cursor on the
                    ' submenu entry and clears the action so the redraw below still runs.
                    menulevel = 0
                    menus.curpos = 2
                    menus.action = classmenu.menuaction.none

                End If

                setuptext()

                menuupdate()

            End If

        End If

        'redraw frame
        If Not menus.action = classmenu.menuaction.quit Then
            ' Repaints the frame and the menu straight onto the form outside the Paint event. The
            ' header is then drawn at once and the timer that was paused above is restarted.
            Dim e As Graphics
            e = Me.CreateGraphics
            e.Clear(backgroundcolour)
            e.Clear(Me.BackColor)
            globals.drawmenuframe(e, True)

            'redraw menu
            globals.menus.drawmenu(e)
            e.Dispose()

            timerUpdateHeader_Tick(New Object, New System.EventArgs)
            timerUpdateHeader.Enabled = True

        End If


    End Sub

    ''' <summary>
    ''' Fills the five shared menu items with the captions of the current level and sets the item
    ''' count. init = True clears the menu first, which is done on load and when entering the
    ''' submenu. It finishes by refreshing the values through menuupdate.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        If init Then menus.clear(True)

        labTitle.Font = stdfont
        labTitle.Text = lang.names(95) 'service tools

        If menulevel = 0 Then
            menus.item(0).setup(groupnames(0), 3, "")
            menus.item(1).setup(groupnames(1), 3, "")
            ' The submenu entry is set up with a different second argument (1) from the group
            ' items (3).
            menus.item(2).setup(lang.names(3), 1, "")
            menus.item(3).setup(groupnames(7), 3, "")
            menus.item(4).setup(groupnames(8), 3, "")
            ' The top-level count comes from deflevel. The submenu always shows all five items.
            menus.count = deflevel
        Else
            menus.item(0).setup(groupnames(2), 3, "")
            menus.item(1).setup(groupnames(3), 3, "")
            menus.item(2).setup(groupnames(4), 3, "")
            menus.item(3).setup(groupnames(5), 3, "")
            menus.item(4).setup(groupnames(6), 3, "")
            menus.count = 5
            ' The title gains the submenu caption while level 1 is active. The header timer draws
            ' this title into the header.
            labTitle.Text = labTitle.Text & " - " & lang.names(3)
        End If

        menuupdate()

    End Sub

    ''' <summary>
    ''' Lets the shared menu interpret the key first, and calls menuactions only when that key
    ''' produced an action.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        menus.Menu_KeyPress(sender, e)

        If Not menus.action = classmenu.menuaction.none Then
            menuactions()
        End If

    End Sub

    ''' <summary>
    ''' Maps F1-F4 and Escape/Up/Down/Enter onto the soft buttons' MouseDown handlers with a
    ''' simulated left click, which only changes the button colour. The action itself fires on
    ''' KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim simulatedmouseevent As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                Call picboxSoftA_MouseDown(sender, simulatedmouseevent)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                Call picboxSoftB_MouseDown(sender, simulatedmouseevent)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                Call picboxSoftC_MouseDown(sender, simulatedmouseevent)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                Call picboxSoftD_MouseDown(sender, simulatedmouseevent)
        End Select

    End Sub


    ''' <summary>
    ''' Completes the key-to-button mapping through the MouseUp handlers, which run the click
    ''' actions. Left/Right are handled only here, and only for items whose flags include 2.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Dim simulatedmouseevent As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    Call picboxSoftA_MouseUp(sender, simulatedmouseevent)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    Call picboxSoftB_MouseUp(sender, simulatedmouseevent)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    Call picboxSoftC_MouseUp(sender, simulatedmouseevent)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    Call picboxSoftD_MouseUp(sender, simulatedmouseevent)
                Case Windows.Forms.Keys.Left
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Windows.Forms.Keys.Right
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            ' A held button skips this release once and resets the flag, so the next key release
            ' acts normally.
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' Soft button A acts as quit and back. B and C move the cursor and redraw only the menu. D
    ''' acts as select.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        Call menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Up()
        Dim drawgraphic As Graphics
        drawgraphic = Me.CreateGraphics()
        menus.drawmenu(drawgraphic)
        drawgraphic.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim drawgraphic As Graphics
        drawgraphic = Me.CreateGraphics()
        menus.drawmenu(drawgraphic)
        drawgraphic.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        Call menuactions()
    End Sub

    ''' <summary>
    ''' MouseDown only recolours the button. The action runs on MouseUp, which restores the colour
    ''' and calls the matching Click handler.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header from the current title into the shared bitmap and reassigns it to the
    ''' picture box.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)

        picboxHeaderInfo.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' Full repaint: background, frame, then menu. menuactions repeats the same sequence when it
    ''' redraws outside this event.
    ''' </summary>
    Private Sub MenuServiceToolsDefault_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)

    End Sub

    ''' <summary>
    ''' Asks for confirmation and then reinitialises each group whose bit is set in defgroups. It
    ''' logs the groups, flags the setup wizard when all five submenu groups were reset, and, if
    ''' calibration or instrument values changed, sends or requests the calibration data.
    ''' </summary>
    Private Sub carryoutdefault()

        Dim ind As Integer
        Dim defstring As String = ""
        Dim saverecalibrations As Boolean = False

        'Workout what's being defaulted
        For ind = 0 To groupnames.Count - 1
            ' Builds a comma-separated list of the marked group names. For example, defgroups = 3
            ' gives the calib and data captions followed by ", ".
            If (defgroups) And (1 << ind) Then defstring = defstring & groupnames(ind) & ", "
        Next
        ' Removes the trailing ", ". This needs at least one marked group in bits 0 to 8, which
        ' menuactions ensures by calling only when defgroups is non-zero.
        defstring = defstring.Substring(0, defstring.Length - 2)

        ' Shows the marked groups in a popup. The reset goes ahead only when the popup returns 4,
        ' and any other result leaves every setting untouched.
        If msgpopup.showdialog(lang.names(96), lang.dialogsnext(21, 1) & vbNewLine & "(" & defstring & ")", lang.keyrefsmuli({1, 0, 18, 19}), 4, False, False, False, False, False, False, False) = 4 Then 'Are you sure?
            If defgroups And DEF_CALIB Then 'calibration values
                optics.calib.initialise(False)
                globals.config.calib.initialise()
                ' Both calibration and instrument resets set this flag, so the calibration is
                ' handled once after all groups have been processed.
                saverecalibrations = True

            End If

            If defgroups And DEF_DATA Then ' clear result, log

                optics.result.clearall()
                syslog.clear()
                ' Any exception from deleting the PDF folder, such as the folder not existing, is
                ' ignored, so the remaining groups are still reset.
                Try
                    System.IO.Directory.Delete("\SDMemory\ADP400\User\PDFs", True)
                Catch ex As Exception

                End Try

            End If
            ' Each of these groups is reset independently, in a fixed order, only when its own bit
            ' is set.
            If defgroups And DEF_METHOD Then methods.initialise()   'initialise methods in memory
            If defgroups And DEF_USERS Then users.initialise()       'initialise users

            If defgroups And DEF_READING Then config.initialise_reading()   'initialise reading config
            If defgroups And DEF_RECORDING Then config.initialise_recording()       'initialise recording config
            If defgroups And DEF_SYSTEM Then config.initialise_system()          'initialise system
            If defgroups And DEF_CONSTS Then config.service.initialise()       'initialise service

            If defgroups And DEF_INSTR Then 'instruments
                instrument.initialise()
                tec.tempconsts.initialise()
                saverecalibrations = True
            End If

            syslog.add(classsyslog.types.system, "Instrument defaulted (" & defstring & ").")

            ' The five submenu groups sum to 124, which fits in a Byte. The wizard is flagged and
            ' saved only when all five are set together.
            Dim allimportant As Byte = DEF_METHOD + DEF_USERS + DEF_READING + DEF_RECORDING + DEF_SYSTEM
            If (defgroups And allimportant) = allimportant Then 'All important data erased
                config.service.setupwizard = 1
                config.service.save(False)
            End If

            ' If pol is running, the calibration is sent now. Otherwise defaultrequested is set
            ' instead.
            If saverecalibrations Then
                If pol.running Then
                    sendpolcalib()
                Else
                    pol.defaultrequested = True
                End If
            End If
        End If

    End Sub

End Class
