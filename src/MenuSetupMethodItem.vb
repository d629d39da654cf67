' Edits one method, methodtoedit, through the shared menus object and closes when the user quits
' or deletes. Load snapshots the method into backupmethod and builds the rows (setuptext, then
' menuupdate). Key, soft-button and idle-timer events set menus.action and call menuactions, which
' runs the selected row's dialog or steps its value left or right. On quit, menuactions checks the
' tube length, compares the method with the snapshot to update live state, and sets DialogResult.
' In every other case it restores the menu, rebuilds the rows and redraws.
Imports System.Runtime
Imports System.GC

Public Class MenuSetupMethodItem

#Region "Declarations"
    ''' <summary>
    ''' Header image, 480 pixels wide, drawn by screenchanged and on each tick of timerUpdateHeader,
    ''' then shown in picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Drawing.Bitmap(480, headerheight)
    Public headercolour As Drawing.Color
    ''' <summary>
    ''' Collects key-press statistics for this form; saved when the form closes.
    ''' </summary>
    Private stats As New ADP400.stats.classStatsForm(ToString())
    ''' <summary>
    ''' Used outside Paint: for menus.drawmenu after navigation or actions, and for measuring the
    ''' title in labTitle_TextChanged.
    ''' </summary>
    Private g As Drawing.Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Set up in Load by menus.setupIdleExit and restarted by kickIdleExit on every input; on each
    ''' tick menus.actionIdleExit runs, then menuactions.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer

    ''' <summary>
    ''' When true, and the logged-in user has SETUP rights, setuptext adds one extra row after the
    ''' fixed rows: either delete or, under cfr protection, the active toggle.
    ''' </summary>
    Public allowdelete As Boolean
    ''' <summary>
    ''' Set only when the user confirms deletion, together with DialogResult OK; it also stops
    ''' menuactions from rebuilding and redrawing the menu afterwards.
    ''' </summary>
    Public deletemethod As Boolean = False
    Public allowadvanced As Boolean = True
    ''' <summary>
    ''' Takes TITLETYPE_MODE or TITLETYPE_METHODNAME. The method-name type replaces the title; the
    ''' mode type allows menuupdate to disable the temperature row.
    ''' </summary>
    Public titletype As Byte

    ''' <summary>
    ''' Snapshot taken in Load. On quit it is compared with methodtoedit to decide whether the
    ''' setpoint, number format and live method copy need updating.
    ''' </summary>
    Private backupmethod As New classmethods.classmethod

    Public disablekeypresses As Boolean
    Public Const TITLETYPE_MODE As Byte = 0
    Public Const TITLETYPE_METHODNAME As Byte = 1
    ''' <summary>
    ''' If true when the form opens, the first KeyUp is swallowed and clears it, so a key still held
    ''' from the previous screen triggers nothing here.
    ''' </summary>
    Public buttonheld As Boolean

#End Region

    Private Sub MenuSetupMethodItem_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        ' The snapshot is taken before setuptext and before any edit, so the quit checks compare
        ' against the method as it was when the form opened.
        methodtoedit.copycontents(backupmethod)
        ' The init flag clears the shared menu before the rows are rebuilt, so no rows from the
        ' previous screen survive.
        setuptext(True)

        labTitle.Text = menus.title
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)

        disablekeypresses = buttonheld
    End Sub

    ''' <summary>
    ''' Row indexes are fixed and must match the order in setuptext: 0 is scale, 1 is tc, 2 is tube
    ''' length and 3 is temperature (only with a peltier). Without a peltier, row 3 is the advanced
    ''' row and is left alone.
    ''' </summary>
    Public Sub menuupdate()
        menus.item(0).value = methodtoedit.scale
        menus.item(1).value = methodtoedit.tc
        ' A tube length of 0 is shown as the text lang.values(157); the tube-length list in
        ' menuactions uses the same text to mean 0.
        If methodtoedit.tubelength.ToString = "0" Then
            menus.item(2).value = lang.values(157)
        Else
            menus.item(2).value = methodtoedit.tubelength.ToString("0") & "mm"
        End If
        If instrument.usepeltier Then
            menus.item(3).value = methodtoedit.settemp.ToString("0.0") & "°C"
            ' Bit 4 in flags makes menuactions ignore select, left and right on a row. Here that
            ' happens when the temperature mode is 0 and the title type is mode.
            If Config.temp.mode = 0 And titletype = TITLETYPE_MODE Then
                menus.item(3).flags = menus.item(3).flags Or 4
            End If
        End If
    End Sub

    ''' <summary>
    ''' Central dispatcher for every action. Timers are stopped while it runs. The menu state is
    ''' saved in bkmenu so the rows and cursor can be put back after any nested dialog.
    ''' </summary>
    Public Sub menuactions()
        Dim bkmenu As New classmenu
        Dim found As Boolean
        Dim scale As classscales.classscale
        Dim tc As classtcs.classtc
        Dim itemselected As Integer
        Dim temp As String
        Dim temparray As String()

        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        menus.backupto(bkmenu)
        ' A disabled row (bit 4) skips the select and left/right handling, but the quit handling
        ' further down still runs.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If menus.action And classmenu.menuaction.selected Then
                Select Case menus.item(menus.curpos).name
                    Case lang.names(50)
                        alist.title = lang.names(29)
                        alist.curpos = scales.findindex(methodtoedit.scale, True)
                        alist.items.Clear()
                        ' The span method is limited to the first two scales, so scales.items must
                        ' hold at least two entries.
                        If methodtoedit.name <> "span" Then
                            For Each scale In scales.items
                                alist.items.Add(scale.name)
                            Next
                        Else
                            alist.items.Add(scales.items(0).name)
                            alist.items.Add(scales.items(1).name)
                        End If
                        frmOBDAREX_ListDialog.ShowDialog()
                        ' The dialog leaves its cursor in alist.curpos; the text of the chosen
                        ' entry becomes the scale name.
                        methodtoedit.scale = alist.items(alist.curpos)
                    Case lang.names(51)
                        alist.title = lang.names(51)
                        alist.curpos = tcs.findindex(methodtoedit.tc, True)
                        alist.items.Clear()
                        If methodtoedit.name <> "span" Then
                            For Each tc In tcs.items
                                alist.items.Add(tc.name)
                            Next
                        Else
                            ' For span only the first three tcs are offered, matching the 0..2
                            ' range used for left/right further down.
                            alist.items.Add(tcs.items(0).name)
                            alist.items.Add(tcs.items(1).name)
                            alist.items.Add(tcs.items(2).name)
                        End If
                        frmOBDAREX_ListDialog.ShowDialog()
                        methodtoedit.tc = alist.items(alist.curpos)
                    ' Builds the tube-length list. For a length of 150 the array is 100mm, 200mm,
                    ' 150mm, values(76), values(157), with itemselected 2. For 0 it is 100mm,
                    ' 200mm, values(76), values(157), with itemselected 3, the values(157) entry.
                    Case lang.names(329)
                        temp = "100mm,200mm"
                        If methodtoedit.tubelength.ToString("0") = "100" Then
                            itemselected = 0
                        ElseIf methodtoedit.tubelength.ToString("0") = "200" Then
                            itemselected = 1
                        Else
                            ' The length is rounded by the "0" format before CInt, so only a
                            ' whole-millimetre value above 0 adds its own entry.
                            If CInt(methodtoedit.tubelength.ToString("0")) > 0 Then
                                temp &= "," & methodtoedit.tubelength.ToString("0") & "mm"
                                itemselected = 2
                            Else
                                itemselected = 3
                            End If
                        End If
                        temp &= "," & lang.values(76)
                        temp &= "," & lang.values(157)
                        temparray = temp.Split(",")
                        alist.autolistfromarray(itemselected, lang.names(329), temparray, False)
                        If alist.action = classalist.actionresult.selected Then
                            If itemselected = 0 Then
                                methodtoedit.tubelength = 100
                            ElseIf itemselected = 1 Then
                                methodtoedit.tubelength = 200
                            Else
                                ' Entries are matched by their text. values(157) sets the length
                                ' to 0, values(76) opens numeric entry for the length, and an
                                ' existing custom entry matches neither, so the length stays as it
                                ' was.
                                If temparray(alist.curpos) = lang.values(157) Then
                                    methodtoedit.tubelength = 0
                                ElseIf temparray(alist.curpos) = lang.values(76) Then
                                    With methodtoedit
                                        numin.showdialoglimitedrange(lang.names(329) & " (mm)", lang.names(101), .tubelength, 3, "", 5, 5, 1, 250, False)
                                    End With
                                End If
                            End If
                        End If
                    Case lang.names(52)
                        selectsettemp()
                    Case lang.names(170)
                        MenuSetupMethodItemAdvanced.headercolour = headercolour
                        MenuSetupMethodItemAdvanced.ShowDialog()
                    Case lang.names(61)
                        ' Deletion happens only if the popup returns 4. The form then closes with
                        ' OK, and deletemethod tells the caller to remove the method.
                        If msgpopup.showdialog(menus.title, lang.dialogsnext(2, 1), lang.keyrefsmuli({1, 0, 18, 19}), 4, False, False, False, False, False, False, False) = 4 Then
                            deletemethod = True
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        End If
                    Case lang.names(391)
                        alist.autolist(methodtoedit.active, menus.item(menus.curpos).name, 2, 2)

                End Select
                ' The action is cleared so the quit test below does not fire on a select.
                menus.action = classmenu.menuaction.none
            ElseIf menus.action And (classmenu.menuaction.right Or classmenu.menuaction.left) Then
                Select Case menus.item(menus.curpos).name
                    Case lang.names(50)
                        ' itemselected is the current scale's index; togglesetting gets it with
                        ' the range 0..Count-1 (0..1 for span), and the value read back afterwards
                        ' picks the new scale.
                        itemselected = scales.findindex(methodtoedit.scale, True)
                        If methodtoedit.name <> "span" Then
                            togglesetting(itemselected, 0, scales.items.Count - 1, menus.action)
                        Else
                            togglesetting(itemselected, 0, 1, menus.action)
                        End If
                        methodtoedit.scale = scales.items(itemselected).name
                    Case lang.names(51)
                        itemselected = tcs.findindex(methodtoedit.tc, True)
                        If methodtoedit.name <> "span" Then
                            togglesetting(itemselected, 0, tcs.items.Count - 1, menus.action)
                        Else
                            togglesetting(itemselected, 0, 2, menus.action)
                        End If
                        methodtoedit.tc = tcs.items(itemselected).name
                    ' Left/right swap 100 and 200 mm. Any other length, 0 or custom, goes to 100
                    ' on left and 200 on right.
                    Case lang.names(329)
                        If methodtoedit.tubelength.ToString("0") = "100" Then
                            methodtoedit.tubelength = 200
                        ElseIf methodtoedit.tubelength.ToString("0") = "200" Then
                            methodtoedit.tubelength = 100
                        Else
                            If menus.action And classmenu.menuaction.left Then
                                methodtoedit.tubelength = 100
                            Else
                                methodtoedit.tubelength = 200
                            End If
                        End If
                    Case lang.names(52)
                        ' Steps the setpoint by 5 and snaps it to a multiple of 5. Example: 23.4
                        ' gives Int(4.68)*5 = 20 on left and 25 on right; 25 gives 20 or 30. The
                        ' result is then clamped to the service min/max control temperatures.
                        If (methodtoedit.settemp Mod 5) > 0 Then
                            If (menus.action And classmenu.menuaction.left) Then
                                methodtoedit.settemp = Int(methodtoedit.settemp / 5) * 5
                            Else
                                methodtoedit.settemp = Int(methodtoedit.settemp / 5) * 5 + 5
                            End If
                        Else
                            If (menus.action And classmenu.menuaction.left) Then
                                methodtoedit.settemp -= 5
                            Else
                                methodtoedit.settemp += 5
                            End If
                        End If
                        If methodtoedit.settemp < Config.service.mincontroltemp Then
                            methodtoedit.settemp = Config.service.mincontroltemp
                        ElseIf methodtoedit.settemp > Config.service.maxcontroltemp Then
                            methodtoedit.settemp = Config.service.maxcontroltemp
                        End If
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If
        ' A dma action skips the quit handling completely.
        If menus.action And classmenu.menuaction.dma Then
        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            found = True
            ' A tube length of 0 is refused for scale equations 102, 103, 105 and 107. After the
            ' popup, found is false and the action is cleared, so the form stays open.
            If methodtoedit.tubelength.ToString("0") = "0" Then
                If methodtoedit.scaleequation = 103 Or methodtoedit.scaleequation = 102 Or _
                methodtoedit.scaleequation = 105 Or methodtoedit.scaleequation = 107 Then
                    msgpopup.showdialog(menus.title, lang.dialogsnext(573, 2), lang.keyrefsmuli({1, 0, 0, 0}), _
                    3, False, False, False, False, False, False, False)
                    found = False
                    menus.action = classmenu.menuaction.none
                End If
            End If
            If found Then
                ' The new setpoint goes to the peltier only if the temperature changed, the edited
                ' method is the one currently selected, and it is not span.
                If methodtoedit.settemp <> backupmethod.settemp And methods.items(methods.selected).name = methodtoedit.name And methodtoedit.name <> "span" Then
                    changepeltiersetpoint(methodtoedit.settemp)
                End If
                ' A change in resolution refreshes result.numformat from the dform of the selected
                ' method's scale.
                If methodtoedit.resol <> backupmethod.resol Then
                    result.numformat = calcdform(scales.items(scales.findindex(methods.items(methods.selected).scale, True)).dform)
                End If
                ' When the method differs from the snapshot, buffer timers are cleared. If the
                ' edited method is the selected one, its fields are copied into methods.items(1):
                ' resol always, and scale, tc and tube length only when usemethods is 0.
                If methodtoedit.different(backupmethod, False, True) Then
                    pol.clearbuffertimers()
                    If methods.selected = methods.findindex(methodtoedit.name) Then
                        methods.items(1).resol = methodtoedit.resol
                        If methods.usemethods = 0 Then
                            methods.items(1).scale = methodtoedit.scale
                            methods.items(1).tc = methodtoedit.tc
                            methods.items(1).tubelength = methodtoedit.tubelength
                        End If
                    End If
                End If
                ' For scale equation 104, eqconsts(3) is copied into result only when the purity
                ' scale's consts(1) is 0.
                If (methodtoedit.scaleequation = 104) Then
                    If scales.items(scales.findindex("purity", True)).consts(1) = 0 Then
                        result.eqconsts(3) = methodtoedit.eqconsts(3)
                    End If
                End If
                ' A normal exit closes the modal form with Cancel; OK is used only for deletion.
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        End If
        ' On every path that keeps the form open: restore the menu state, rewrite the row names
        ' and values, redraw, and restart both timers.
        If Not (menus.action = classmenu.menuaction.quit) And Not (deletemethod) Then
            menus.restorefrom(bkmenu)
            setuptext()
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Fixed row order: scale, tc, tube length, temperature (only with a peltier), advanced.
    ''' Without a peltier the count is 4; with one it is 5. The optional delete or active row is
    ''' added at index count. The span method is cut to 2 rows.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        Dim index As Integer
        Dim greyactive As Boolean = False
        If init Then
            ' Only the first build clears the menu; later calls overwrite rows in place, so the
            ' cursor restored by menuactions is kept.
            menus.clear(True)
        End If
        menus.title = lang.titles(35)
        index = 0
        menus.item(index).setup(lang.names(50), 3, "")
        index += 1
        menus.item(index).setup(lang.names(51), 3, "")
        index += 1
        menus.item(index).setup(lang.names(329), 3, "")
        index += 1
        If instrument.usepeltier Then
            menus.item(index).setup(lang.names(52), 3, "")
            index += 1
            menus.item(index).setup(lang.names(170), 0, "")
            menus.count = index + 1
        Else
            menus.item(index).setup(lang.names(170), 0, "")
            menus.count = index + 1
        End If
        If allowdelete Then
            If users.loggedinuser.rights And classusers.enumrights.SETUP Then
                If users.protectionlevel = classusers.protectionlevels.cfr Then
                    menus.item(menus.count).name = lang.names(391)
                    ' The active row shows values(2 + active) and gets flags 1; it is the only row
                    ' this code gives that value.
                    menus.item(menus.count).value = lang.values(2 + methodtoedit.active)
                    menus.item(menus.count).flags = 1
                    ' For an inactive method, every row except the active toggle is then disabled
                    ' with bit 4, so the only thing the user can do is reactivate it.
                    greyactive = Not CBool(methodtoedit.active)
                Else
                    menus.item(menus.count).name = lang.names(61)
                    menus.item(menus.count).flags = 0
                End If
                menus.count += 1
            End If
        End If
        If titletype = TITLETYPE_METHODNAME Then
            menus.title = lang.names(138) & methodtoedit.name
        End If
        If methodtoedit.name = "span" Then
            ' Span keeps only scale and tc; the tube-length, temperature, advanced and extra rows
            ' stay set up but sit beyond count.
            menus.count = 2
        End If
        If greyactive Then
            For index = 0 To menus.count - 1
                If menus.item(index).name <> lang.names(391) Then
                    menus.item(index).flags = menus.item(index).flags Or 4
                End If
            Next
        End If
        ' Setting labTitle.Text fires labTitle_TextChanged, which trims the title to fit the
        ' label.
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        ' The key is recorded and the idle timeout restarted before menus interprets the key. Any
        ' action that results goes to menuactions.
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Keys only press the matching soft button here, which changes its colour. The action runs on
    ''' KeyUp through MouseUp and then Click. Nothing is passed as the mouse arguments.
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' If a key was held when the form opened, this release only clears buttonheld.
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
                ' Left and right act only on rows whose flags have bit 2 set.
                Case Keys.Left
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False 'now unholding the button.
        End If
    End Sub

    Private Sub MenuSetupMethodItem_Paint(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        ' Repaints the background, frame and whole menu; the other handlers draw only the menu,
        ' through g.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub

    ''' <summary>
    ''' Button A quits: it runs the same quit path as Escape, including the tube-length check.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Buttons B and C only move the cursor and redraw; they never call menuactions.
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Button D selects the current row; menuactions then dispatches on the row's name.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftA.MouseDown
        ' Pressing a soft button restarts the idle timeout and shows the down colour; the action
        ' waits for MouseUp.
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Releasing restores the up colour, then runs the button's click logic.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftA.Paint

        ' Button captions come from lang.keyrefs and are drawn with the shared font, pen and
        ' brush.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftB.Paint

        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftC.Paint

        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftD_MouseDown( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftD.Paint

        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


#Region "Timer Blocks"


    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header with the current title each tick; menuactions disables this timer
        ' while it runs.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub

#End Region

    ''' <summary>
    ''' Lets the user pick, add, edit or delete the method's limits, looping until the list dialog
    ''' returns quit. At most 3 limits exist.
    ''' </summary>
    Public Sub setlimits()
        Dim index As Integer
        Dim x As String
        Dim xarr As String()
        Dim indexlimittoedit As Integer

        Dim lelimit As classmethods.classmethod.classlimits.classlimititem

        Do
            x = ""
            For index = 0 To methodtoedit.limits.items.Count - 1
                ' The label for each limit is lang.values(87 + parameter), followed by a comma.
                x &= lang.values(87 + methodtoedit.limits.items(index).parameter) & ","
            Next
            ' With fewer than 3 limits, lang.values(35) is added as the last entry for a new
            ' limit. Example: with 2 limits the list has 3 entries, and picking index 2 (= Count)
            ' adds one. With 3 limits the trailing comma is cut off instead, so nothing can be
            ' added.
            If methodtoedit.limits.items.Count < 3 Then
                x &= lang.values(35)
            Else
                x = x.Substring(0, x.Length - 1)
            End If
            xarr = x.Split(",")
            ' The list cursor starts at the first entry on every pass.
            index = 0
            alist.autolistfromarray(index, lang.names(54), xarr, False)
            If alist.action = classalist.actionresult.selected Then
                If alist.curpos = methodtoedit.limits.items.Count Then
                    ' A new limit is a reading limit with lower and upper set to 0; it is added
                    ' before the edit dialog opens, so the dialog edits the stored item.
                    lelimit = New classmethods.classmethod.classlimits.classlimititem
                    lelimit.parameter = classmethods.classmethod.classlimits.parameters.reading

                    lelimit.lower = 0
                    lelimit.upper = 0
                    methodtoedit.limits.items.Add(lelimit)
                End If
                indexlimittoedit = alist.curpos
                MenuSetupMethodItemAdvancedLimit.limittoedit = methodtoedit.limits.items(indexlimittoedit)
                MenuSetupMethodItemAdvancedLimit.ShowDialog()
                If MenuSetupMethodItemAdvancedLimit.limittoeditdelete Then
                    ' The edit dialog can flag the limit for deletion; it is removed by identity
                    ' after the dialog closes.
                    methodtoedit.limits.items.Remove(methodtoedit.limits.items(indexlimittoedit))
                End If
                ' Forcing selected keeps the loop going after an edit; only a quit from the list
                ' ends it. Afterwards the action is reset to none.
                alist.action = classalist.actionresult.selected
            End If
        Loop Until (alist.action = classalist.actionresult.quit)
        alist.action = classalist.actionresult.none
    End Sub

    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        ' A title wider than the label is shortened with an ellipsis to 2 pixels less than the
        ' label width, measured with the form's g.
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
    End Sub

    Private Sub MenuSetupMethodItem_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Saves the key statistics when the form closes.
        stats.save()
    End Sub

End Class
