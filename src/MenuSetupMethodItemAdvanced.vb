' Builds a keypad-driven menu for editing the advanced settings of the global methodtoedit:
' stability mode, limits, resolution, and a set of equation constants that depends on the equation
' code of the method's scale. setuptext lays out the rows for that scale, and menuupdate writes
' the current values into them. Key and soft-button events set menus.action, and menuactions then
' routes the selected row to a list or number dialog, or steps its value left or right. After each
' action that is not a quit, the form rebuilds the rows and redraws through the shared menus
' object and the form-level Graphics g. Two timers run alongside: one refreshes the header bitmap
' and one drives the idle exit.
Imports ADP400.stats

Public Class MenuSetupMethodItemAdvanced

    ''' <summary>
    ''' Off-screen header image, 480 pixels wide; screenchanged and the header timer draw into it,
    ''' and it is then assigned to picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Public headercolour As Color

    ''' <summary>
    ''' Keystroke statistics are keyed by this form's ToString text, recorded on key events and
    ''' saved when the form closes.
    ''' </summary>
    Private stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Used by menus.drawmenu for redraws outside Paint; Load disposes it and creates a new one, so
    ''' it always targets the current window.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()

    ''' <summary>
    ''' WithEvents is what lets timerIdleExit_Tick attach with Handles; menus.setupIdleExit
    ''' configures the timer in Load and kickIdleExit restarts the countdown on each user input.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer

    ''' <summary>
    ''' When True, the next KeyUp is swallowed without acting and the flag is cleared; nothing in
    ''' this form sets it to True.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Load lays out the soft buttons and title, builds the rows with init True (the only call that
    ''' passes True to menus.clear), draws the header, then starts both timers.
    ''' </summary>
    Private Sub MenuSetupMethodItemAdvanced_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    Sub menuupdate()

        ' Fills each row's value text in the same row order that setuptext created, so both
        ' methods must keep their scale cases in step.
        menus.item(0).value = methodtoedit.stability.modeString()

        If methodtoedit.limits.items.Count > 0 Then
            menus.item(1).value = lang.values(3)
        Else
            menus.item(1).value = lang.values(7)
        End If

        ' Resolution labels are consecutive from lang.values(23); resol 0 shows entry 23 and resol
        ' 2 shows entry 25, matching the base of 23 passed to autolist in menuactions.
        menus.item(2).value = lang.values(23 + methodtoedit.resol)

        ' The scale is looked up by methodtoedit.scale and its equation field, taken as an
        ' integer, picks which constants rows 3 and up display.
        Dim tmpInt As Integer = CInt(scales.items(scales.findindex(methodtoedit.scale, True)).equation)

        If tmpInt = 102 Then 'volt
            menus.item(3).value = methodtoedit.eqconsts(3).ToString("0.000")
        ElseIf tmpInt = 107 Then 'amp
            menus.item(3).value = methodtoedit.eqconsts(3).ToString("0.000")
            menus.item(4).value = methodtoedit.eqconsts(4).ToString("0.00")
        ElseIf tmpInt = 104 Then 'loglinear
            ' Row 3 is only written when the scale's consts(1) is below 1.0, and eqconsts(3) is
            ' clamped to 100 first, which is the same upper bound the edit dialog enforces.
            If scales.items(scales.findindex(methodtoedit.scale, True)).consts(1) < 1.0 Then 'cant be less
                If methodtoedit.eqconsts(3) > 100 Then methodtoedit.eqconsts(3) = 100
                menus.item(3).value = methodtoedit.eqconsts(3).ToString("0.00")
            End If
        ElseIf tmpInt = 103 Then 'linear
            menus.item(3).value = methodtoedit.eqconsts(2).ToString("0.00")
        ElseIf tmpInt = 105 Then 'polynomial
            menus.item(3).value = methodtoedit.eqconsts(3).ToString("0.000")
        ElseIf tmpInt = 106 Then 'offset
            menus.item(3).value = methodtoedit.eqconsts(3).ToString("0.000")
            menus.item(4).value = methodtoedit.eqconsts(2).ToString("0.000")
            menus.item(5).value = methodtoedit.eqconsts(4).ToString("0.00")
            menus.item(6).value = methodtoedit.eqconsts(5).ToString("0.00")
        ElseIf tmpInt = 100 Then
            menus.item(3).value = methodtoedit.multi.ToString("0.00")
            ' A method named exactly "span" has no stream range row, so row 4 is left untouched;
            ' range 0 to 6 shows lang.values(90) to (96).
            If methodtoedit.name <> "span" Then
                menus.item(4).value = lang.values(90 + methodtoedit.range)
            End If
        Else
            menus.item(3).value = methodtoedit.multi.ToString("0.00")
        End If


    End Sub


    ''' <summary>
    ''' Central dispatcher for every menu action from keys, soft buttons and the idle timer; it
    ''' expects menus.action to be set before the call.
    ''' </summary>
    Sub menuactions()

        Dim tmpmenuformer As New classmenu
        Dim tmpstr As System.Text.StringBuilder = New System.Text.StringBuilder

        ' Both timers are stopped while a dialog may be open, so neither the header redraw nor the
        ' idle exit fires underneath it; they restart only on the non-quit path at the end.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Snapshot of the shared menus state, restored just before the rows are rebuilt, so
        ' dialogs opened below leave this menu as it was.
        menus.backupto(tmpmenuformer)

        ' Row actions run only when bit value 4 is clear in the current row's flags; quit handling
        ' further down still runs either way.
        If (menus.item(menus.curpos).flags And 4) = 0 Then

            If (menus.action And classmenu.menuaction.selected) Then

                ' Rows are matched by their localized name rather than their position, because row
                ' positions shift with the scale type; the first Case whose text matches wins.
                Select Case menus.item(menus.curpos).name

                    Case lang.names(53) ' mode'
                        setstability()
                    Case lang.names(54)
                        setlimits()
                    Case lang.names(27) ' resolution'
                        ' The list shows 1 + maxresol entries starting at lang.values(23), so
                        ' resol can become 0 to maxresol, the same range the left/right toggle
                        ' uses.
                        alist.autolist(methodtoedit.resol, lang.names(27), 23, 1 + instrument.maxresol)
                    Case lang.names(176) ' stream range'
                        alist.autolist(methodtoedit.range, lang.names(176), 90, 7)
                    Case lang.names(175) ' MF
                        numin.showdialoglimitedrange(lang.names(175), lang.names(101), methodtoedit.multi, 128, "", classnumin.states.value, classnumin.states.standard, -100, 100, True)
                        ' Rounds to two decimals so the stored factor matches its "0.00" display;
                        ' for example, 1.234 becomes 1.23.
                        methodtoedit.multi = Math.Round(methodtoedit.multi, 2)
                    Case lang.names(178) ' Tube length
                        numin.showdialoglimitedrange(lang.names(178), lang.names(101), methodtoedit.tubelength, 128, "", classnumin.states.value, classnumin.states.standard, 0.001, 2.2, False)
                    Case lang.names(177) ' Cell const lambda
                        ' The volt and amp rows both edit eqconsts(3) through this same entry,
                        ' within 0.0001 to 500.
                        numin.showdialoglimitedrange(lang.names(177), lang.names(101), methodtoedit.eqconsts(3), 128, "", classnumin.states.value, classnumin.states.precise, 0.0001, 500, False)
                    Case lang.names(179) ' Offset (const 2)
                        numin.showdialoglimitedrange(lang.names(179), lang.names(101), methodtoedit.eqconsts(2), 128, "", classnumin.states.value, classnumin.states.precise, -36000, 36000, True)
                    Case lang.names(180)
                        numin.showdialoglimitedrange(lang.names(180), lang.names(101), methodtoedit.eqconsts(3), 128, "", classnumin.states.value, classnumin.states.precise, 0.01, 100, False)
                    Case lang.names(183) ' Offset (const 2)
                        numin.showdialoglimitedrange(lang.names(183), lang.names(101), methodtoedit.eqconsts(2), 128, "", classnumin.states.value, classnumin.states.precise, 0.001, 1500, False)
                    Case lang.names(181) 'KCl 100' U
                        numin.showdialoglimitedrange(lang.names(181), lang.names(101), methodtoedit.eqconsts(4), 128, "", classnumin.states.value, classnumin.states.precise, -360, 360, True)
                    Case lang.names(182) 'KCl 100 V
                        numin.showdialoglimitedrange(lang.names(182), lang.names(101), methodtoedit.eqconsts(5), 128, "", classnumin.states.value, classnumin.states.precise, -360, 360, True)
                    Case lang.names(184) ' kcl 146
                        numin.showdialoglimitedrange(lang.names(184), lang.names(101), methodtoedit.eqconsts(3), 128, "", classnumin.states.value, classnumin.states.precise, 0.001, 1500, True)
                    Case lang.names(310) ' SPC pure water
                        numin.showdialoglimitedrange(lang.names(310), lang.names(101), methodtoedit.eqconsts(4), 128, "", classnumin.states.value, classnumin.states.precise, 0, 99.9999, False)
                End Select

                ' The action is cleared after handling, so the quit test below sees none and the
                ' menu is rebuilt.
                menus.action = classmenu.menuaction.none

            ElseIf menus.action And classmenu.menuaction.left Or menus.action And classmenu.menuaction.right Then

                Select Case menus.item(menus.curpos).name
                    Case lang.names(27) ' resolution'
                        togglesetting(methodtoedit.resol, 0, instrument.maxresol, menus.action)
                    Case lang.names(175) ' MF
                        ' Steps the factor by 0.5 within -100 to 100 and then rounds it to two
                        ' decimals, as the dialog path does.
                        togglesetting(methodtoedit.multi, -100, 100, menus.action, 0.5F)
                        methodtoedit.multi = Math.Round(methodtoedit.multi, 2)
                    Case lang.names(176) ' range
                        togglesetting(methodtoedit.range, 0, 6, menus.action)
                End Select

                menus.action = classmenu.menuaction.none

            End If

        End If

        ' A dma action skips the quit handling and falls through to the rebuild below.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then

        ElseIf ((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' On quit the menus state is not restored and the timers stay off, since the form is
        ' closing.
        If menus.action <> classmenu.menuaction.quit Then

            menus.restorefrom(tmpmenuformer)
            ' Rows are rebuilt from scratch because an edit here can change which scale rows
            ' exist; setuptext also refreshes the values through menuupdate.
            Call setuptext()

            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)

        End If

    End Sub

    ''' <summary>
    ''' Edits the stability settings as one unit: the four fields are copied first and written back
    ''' whenever the user backs out at any step, so a cancelled edit leaves them unchanged.
    ''' </summary>
    Sub setstability()
        Dim escape As Boolean
        Dim backup As New classmethods.classmethod.classstability
        Dim modes() As String
        Dim str, buffer As String


        ' Despite its name, escape True means carry on; it becomes False on any cancel, which
        ' triggers the restore at the end.
        escape = True

        buffer = lang.values(41) & "," & lang.values(42)
        ' The third mode entry is offered only when the instrument uses a Peltier, so with
        ' usepeltier False the mode can only be 0 or 1.
        If instrument.usepeltier Then buffer &= "," & lang.values(44)
        modes = buffer.Split(CChar(","))


        backup.mode = methodtoedit.stability.mode
        backup.value = methodtoedit.stability.value
        backup.parameter = methodtoedit.stability.parameter
        backup.noof = methodtoedit.stability.noof

        alist.autolistfromarray(methodtoedit.stability.mode, lang.names(53), modes, False)
        If alist.action = classalist.actionresult.quit Then
            escape = False
        End If

        If escape Then

            ' Prompt label is modeString with its first letter uppercased and a colon added; for
            ' example, "abc" becomes "Abc:".
            str = methodtoedit.stability.modeString().Substring(0, 1).ToUpper & methodtoedit.stability.modeString().Substring(1) & ":"

            ' Defaults are reset only when the mode actually changed; mode 2 starts at value 0.2
            ' with 5 iterations, and any other mode starts at value 0 with 2.
            If methodtoedit.stability.mode <> backup.mode Then
                If methodtoedit.stability.mode = 2 Then
                    methodtoedit.stability.value = 0.2
                    methodtoedit.stability.parameter = 0 'init
                    methodtoedit.stability.noof = 5
                Else
                    methodtoedit.stability.value = 0
                    methodtoedit.stability.parameter = 0 'init
                    methodtoedit.stability.noof = 2
                End If
            End If

            If methodtoedit.stability.mode = 1 Then

                'Noise mode.
                numin.showdialoglimitedrange(lang.names(53), str, methodtoedit.stability.noof, 12, "", classnumin.states.whole, classnumin.states.whole, 0, 240, False) 'no of samples

                ' Here the count is taken from numin.value on entry; any other dialog result
                ' counts as a cancel.
                If numin.action = classnumin.actionresults.entered Then
                    methodtoedit.stability.noof = numin.value
                Else
                    escape = False
                End If

            ElseIf methodtoedit.stability.mode = 2 Then

                ' Mode 2 asks two questions in sequence: a value from 0.2 to 5, then an iteration
                ' count from 1 to 240, and quitting either one undoes the whole edit.
                numin.showdialoglimitedrange(lang.names(22), lang.names(68) & ":", methodtoedit.stability.value, 18, "", classnumin.states.parameter, classnumin.states.parameter, 0.2, 5, False) 'param before.
                If numin.action = classnumin.actionresults.entered Then
                    numin.showdialoglimitedrange(lang.names(22), lang.names(237), methodtoedit.stability.noof, 128, "", classnumin.states.whole, classnumin.states.whole, 1, 240, False) 'no of iterations.
                    If numin.action = classnumin.actionresults.quit Then
                        escape = False
                    End If
                Else
                    escape = False
                End If

            End If
        End If 'i.e. if (escape)

        If escape = False Then
            methodtoedit.stability.mode = backup.mode
            methodtoedit.stability.value = backup.value
            methodtoedit.stability.parameter = backup.parameter
            methodtoedit.stability.noof = backup.noof
        End If

    End Sub

    ''' <summary>
    ''' Loops on a list of the existing limits plus an Add entry, opening the limit editor for the
    ''' chosen entry, until the list is quit or a return to the measurement display is requested.
    ''' </summary>
    Sub setlimits()

        Dim str As String
        Dim th1, th2 As Integer
        Dim tmpstr() As String
        Dim tmplimititem As classmethods.classmethod.classlimits.classlimititem

        Dim loop1 As Integer

        Do

            str = ""

            For loop1 = 0 To methodtoedit.limits.items.Count - 1
                ' Each limit is listed by the label for its parameter, starting at
                ' lang.values(87), and each label is followed by a comma.
                str &= lang.values(87 + methodtoedit.limits.items(loop1).parameter) & ","
            Next

            ' With fewer than 3 limits the trailing comma is followed by the Add label; at 3 there
            ' is no Add entry, so no more than 3 limits can be created here. For example, 2 limits
            ' give three entries with Add at index 2.
            If methodtoedit.limits.items.Count < 3 Then 'include an Add if less than 3.
                str &= lang.values(35)
            Else
                str = str.Substring(0, str.Length - 1) 'remove trailing comma.
            End If

            tmpstr = str.Split(CChar(","))

            ' The list cursor starts at the top on every pass through the loop.
            th1 = 0 'init
            Call alist.autolistfromarray(th1, lang.names(54), tmpstr, False)

            If alist.action = classalist.actionresult.selected Then 'selected

                'If Add was selected...
                If alist.curpos = methodtoedit.limits.items.Count Then

                    tmplimititem = New classmethods.classmethod.classlimits.classlimititem
                    tmplimititem.parameter = classmethods.classmethod.classlimits.parameters.reading
                    tmplimititem.lower = 0
                    tmplimititem.upper = 0

                    ' The new item starts as a reading limit with both bounds 0 and is then edited
                    ' like any existing item.
                    methodtoedit.limits.items.Add(tmplimititem) 'add an empty item.
                End If

                'edit the selected item.
                th2 = alist.curpos
                ' The editor form receives the item itself and reports deletion through
                ' limittoeditdelete, which is read after ShowDialog returns.
                MenuSetupMethodItemAdvancedLimit.limittoedit = methodtoedit.limits.items(th2)
                MenuSetupMethodItemAdvancedLimit.ShowDialog()

                If MenuSetupMethodItemAdvancedLimit.limittoeditdelete Then
                    ' The item is removed by reference through th2, the index captured before the
                    ' editor opened.
                    methodtoedit.limits.items.Remove(methodtoedit.limits.items(th2))
                End If

                'get the list again, still in Setup Limit mode.
                alist.action = classalist.actionresult.selected

            End If

        Loop Until alist.action = classalist.actionresult.quit Or menus.quittomeasurementdisplay

    End Sub

    ''' <summary>
    ''' Rebuilds the row list: three fixed rows, then the rows for the scale's equation code, with
    ''' menus.count grown to match. For example, the offset code gives 7 rows, and code 100 gives 5,
    ''' or 4 for a method named "span".
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)

        menus.clear(init)

        menus.title = lang.titles(42)

        menus.item(0).setup(lang.names(53), 1, "")
        menus.item(1).setup(lang.names(54), 1, "")
        ' The second argument is the row's flags: 3 marks the rows that take left/right steps
        ' (resolution, MF and stream range), and 1 marks rows that only open a dialog.
        menus.item(2).setup(lang.names(27), 3, "")

        menus.count = 3

        Select Case CInt(scales.items(scales.findindex(methodtoedit.scale, True)).equation)

            Case 102 'volt
                menus.item(3).setup(lang.names(177), 1, "") 'Cell const lambda
                menus.count += 1
            Case 107 'amp
                menus.item(3).setup(lang.names(177), 1, "") 'Cell const lambda
                menus.item(4).setup(lang.names(310), 1, "") 'SPC pure water
                menus.count += 2
            Case 104 'loglinear
                ' This row exists only when consts(1) is exactly 0, a narrower test than the one
                ' in menuupdate.
                If scales.items(scales.findindex(methodtoedit.scale, True)).consts(1) = 0 Then
                    menus.item(3).setup(lang.names(180), 1, "")  'KCL 100 96
                    menus.count += 1
                End If
            Case 103 'linear
                menus.item(3).setup(lang.names(179), 1, "") 'Offset
                menus.count += 1
            Case 105 'polynomial
                menus.item(3).setup(lang.names(184), 1, "") 'KCL 146 96
                menus.count += 1
            Case 106 'offset
                menus.item(3).setup(lang.names(184), 1, "") 'KCL 146 96
                menus.item(4).setup(lang.names(183), 1, "") 'Offset
                menus.item(5).setup(lang.names(181), 1, "") 'KCl 100' U
                menus.item(6).setup(lang.names(182), 1, "") 'KCl 100 V
                menus.count += 4
            Case 100
                menus.item(3).setup(lang.names(175), 3, "") 'MF
                menus.count += 1
                If methodtoedit.name <> "span" Then
                    menus.item(4).setup(lang.names(176), 3, "") 'Stream range
                    menus.count += 1
                End If
            Case Else
                menus.item(3).setup(lang.names(175), 3, "") 'MF
                menus.count += 1
        End Select

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        ' Values are filled last, after the rows and count are in place.
        menuupdate()

    End Sub

    ''' <summary>
    ''' Records the key, restarts the idle countdown, and lets the menu interpret the key; any
    ''' non-zero action it leaves is dispatched at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)

        If menus.action Then menuactions()

    End Sub
    ''' <summary>
    ''' Key presses map onto the soft-button MouseDown handlers, which only recolour the button and
    ''' kick the idle timer; the real action happens on key release in menu_KeyUp.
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
    ''' Release of a mapped key fires the matching MouseUp, and so its click. Left and Right act
    ''' only on rows whose flags include bit value 2, which are the rows set up with flags 3.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        If buttonheld = False Then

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
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.left
                        Call menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.right
                        Call menuactions()
                    End If
            End Select

        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' A full repaint clears the form and redraws the frame and menu using the paint Graphics
    ''' rather than g.
    ''' </summary>
    Private Sub MenuSetupMethodItemAdvanced_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)

    End Sub
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        stats.save()
    End Sub

    ''' <summary>
    ''' The click handlers have no Handles clause and are reached only through the MouseUp handlers,
    ''' so both mouse and keys act on release.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Quit makes menuactions set DialogResult to Cancel, which closes the modal form.
        menus.action = classmenu.menuaction.quit
        Call menuactions()

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.kickIdleExit(timerIdleExit)
        ' Moving the cursor needs only a redraw of the menu, not a rebuild of the rows, so
        ' menuactions is not called.
        menus.Menu_Up()
        menus.drawmenu(g)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.selected
        Call menuactions()

    End Sub


    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP

        Call picboxSoftA_Click(sender, e)

    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP

        Call picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN

    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP

        Call picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP

        Call picboxSoftD_Click(sender, e)

    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' The header is redrawn into the same bitmap and reassigned on each tick; this timer stays off
    ''' while menuactions is running.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)

        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        ' The menu decides the idle-exit action, and menuactions then carries it out through the
        ' same path as a key press.
        menus.actionIdleExit()
        menuactions()

    End Sub

    ''' <summary>
    ''' Shortens the title with "..." when it is wider than the label, leaving a 2-pixel margin; the
    ''' measuring Graphics is created here and disposed.
    ''' </summary>
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged

        Dim tmpg As Graphics = Me.CreateGraphics()

        If tmpg.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(tmpg, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If

        tmpg.Dispose()

    End Sub

    Private Sub MenuSetupMethodItemAdvanced_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        stats.save()

    End Sub


End Class
