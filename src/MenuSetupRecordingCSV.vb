''' <summary>
''' Lets the user choose which fields go into the recorded CSV output, each field being one bit of
''' config.record.limsoutputfields. A main page lists four groups, and choosing one switches this
''' same form to that group's page. On a group page each item shows yes or no for its bit; Select
''' opens a list to set it, and Left/Right flips it in place. setuptext builds the items for the
''' current page and then calls menuupdate to fill in their values from the bitmask. Key,
''' soft-button and idle-timer input all end in menuactions, which acts on menus.action and then
''' either redraws or closes the form with DialogResult OK.
''' </summary>
Public Class MenuSetupRecordingCSV

    ''' <summary>
    ''' Header image redrawn on each tick of timerUpdateHeader and shown in picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Records key presses for this form and is saved when the form closes.
    ''' </summary>
    Dim stats As New ADP400.stats.classStatsForm(ToString)

    ''' <summary>
    ''' Used for immediate redraws outside Paint; Load replaces it for the new window and Disposed
    ''' releases it.
    ''' </summary>
    Dim g As Graphics = CreateGraphics()
    ''' <summary>
    ''' Set up in Load and kicked on every input; when it fires, its tick runs menuactions like any
    ''' other input.
    ''' </summary>
    Private WithEvents timerIdleExit As New Windows.Forms.Timer()

#Region "Variables"
    ''' <summary>
    ''' Page ids are only ever compared with page, which selects the item set in setuptext,
    ''' menuupdate and menuactions.
    ''' </summary>
    Dim PAGE_MAIN As Byte = 0
    Dim PAGE_INSTR As Byte = 1
    Dim PAGE_CALIB As Byte = 2
    Dim PAGE_TRACE As Byte = 3
    Dim PAGE_READ As Byte = 4
    ''' <summary>
    ''' Set by menuactions when a group is chosen and reset to PAGE_MAIN when quitting from a group
    ''' page.
    ''' </summary>
    Dim page As Byte = PAGE_MAIN
    ''' <summary>
    ''' When True, the next key-up is swallowed and the flag is cleared instead of acting on the
    ''' key.
    ''' </summary>
    Public buttonheld As Boolean
#End Region

#Region "Form_Load"
    Private Sub MenuSetupRecordingCSV_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        g.Dispose()
        g = CreateGraphics()   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        ' init clears the menu first so no items from before remain, then builds the main page.
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        ' Starts idle-exit timing; each later input calls kickIdleExit on the same timer.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub
#End Region

#Region "Setup"
    ''' <summary>
    ''' Rebuilds title and items for the current page; menuactions matches the item names set here
    ''' by exact text, so every label must be built with the same expression in both places.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then
            menus.clear(True)
        End If

        If page = PAGE_MAIN Then
            menus.title = lang.names(408)
            ' The "..." suffix is part of the name that menuactions compares to pick the group
            ' page.
            menus.item(0).setup(lang.names(405) & "...", 1, "")
            menus.item(1).setup(lang.names(1) & "...", 1, "")
            menus.item(2).setup(lang.names(34) & "...", 1, "")
            menus.item(3).setup(lang.names(17) & "...", 1, "")
            ' count must equal the number of items set up for the page just above.
            menus.count = 4
        ElseIf page = PAGE_INSTR Then
            menus.title = lang.names(405) & " " & lang.names(407)
            menus.item(0).setup(lang.names(388), 3, "")
            menus.item(1).setup(trimendofstring(lang.dialogs(352), 1), 3, "")
            menus.item(2).setup(lang.names(389), 3, "")
            menus.item(3).setup(lang.names(406), 3, "")
            menus.count = 4
        ElseIf page = PAGE_CALIB Then
            menus.title = lang.names(1) & " " & lang.names(407)
            menus.item(0).setup(trimendofstring(lang.dialogs(97), 1), 3, "")
            menus.item(1).setup(trimendofstring(lang.dialogs(98), 1), 3, "")
            menus.count = 2
        ElseIf page = PAGE_TRACE Then
            menus.title = lang.names(34) & " " & lang.names(407)
            menus.item(0).setup(trimendofstring(lang.names(136), 1), 3, "")
            menus.item(1).setup(trimendofstring(lang.names(89), 1), 3, "")
            ' This label comes from configuration rather than the language table, and menuactions
            ' compares against the same trimmed caption.
            menus.item(2).setup(trimendofstring(config.glp.sampleidcaption, 1), 3, "")
            menus.item(3).setup(trimendofstring(lang.names(71), 1), 3, "")
            menus.item(4).setup(lang.names(395), 3, "")
            menus.count = 5
        ElseIf page = PAGE_READ Then
            menus.title = lang.names(17) & " " & lang.names(407)
            menus.item(0).setup(lang.names(17), 3, "")
            menus.item(1).setup(lang.names(53), 3, "")
            menus.item(2).setup(lang.names(22), 3, "")
            menus.item(3).setup(lang.names(212), 3, "")
            menus.item(4).setup(lang.names(25), 3, "")
            menus.item(5).setup(lang.names(54), 3, "")
            menus.count = 6
        End If


        labTitle.Font = stdfont
        labTitle.Text = menus.title

        ' Values are filled in after the items exist, so a page change only needs this one call.
        menuupdate()
    End Sub


    ''' <summary>
    ''' Item index to bit mapping; it must follow the item order in setuptext, so reordering one
    ''' means reordering the other.
    ''' </summary>
    Sub menuupdate()

        If page = PAGE_MAIN Then
            ' Group masks are sums of their pages' bits, e.g. 30 = 2+4+8+16 and 96 = 32+64, so
            ' each main item summarises its whole page.
            menuvaluesset(0, 30)
            menuvaluesset(1, 96)
            menuvaluesset(2, 7552)
            menuvaluesset(3, 516096)

        ElseIf page = PAGE_INSTR Then
            ' Single bits, matching the bits menuactions passes to menufieldsetting and
            ' togglefieldsetting for the same labels.
            menuvalues(0, 2)
            menuvalues(1, 4)
            menuvalues(2, 8)
            menuvalues(3, 16)

        ElseIf page = PAGE_CALIB Then
            menuvalues(0, 32)
            menuvalues(1, 64)

        ElseIf page = PAGE_TRACE Then
            menuvalues(0, 128)
            menuvalues(1, 256)
            menuvalues(2, 1024)
            menuvalues(3, 2048)
            menuvalues(4, 4096)

        ElseIf page = PAGE_READ Then
            menuvalues(0, 8192)
            menuvalues(1, 16384)
            menuvalues(2, 32768)
            menuvalues(3, 65536)
            menuvalues(4, 131072)
            menuvalues(5, 262144)
        End If

    End Sub
#End Region

#Region "Actions"
    ''' <summary>
    ''' Central handler: reads menus.action, changes a field, switches page or quits, then redraws
    ''' unless quitting.
    ''' </summary>
    Public Sub menuactions()

        ' Both timers are stopped while the action runs and are restarted at the end only if the
        ' form stays open.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Static, so it keeps the main-page cursor across calls and restores it when leaving a
        ' group page.
        Static cl As Integer = 0

        ' Items with flag bit 4 set ignore select and left/right; quit is still handled below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) Then

                If page = PAGE_MAIN Then
                    cl = menus.curpos
                    ' Branches compare against the built labels; if two labels came out as the
                    ' same text, the first matching branch wins.
                    If menus.item(menus.curpos).name = lang.names(405) & "..." Then
                        page = PAGE_INSTR
                    ElseIf menus.item(menus.curpos).name = lang.names(1) & "..." Then
                        page = PAGE_CALIB
                    ElseIf menus.item(menus.curpos).name = lang.names(34) & "..." Then
                        page = PAGE_TRACE
                    ElseIf menus.item(menus.curpos).name = lang.names(17) & "..." Then
                        page = PAGE_READ
                    End If
                    ' A newly opened page always starts on its first item.
                    menus.curpos = 0
                ElseIf page = PAGE_INSTR Then
                    If menus.item(menus.curpos).name = lang.names(388) Then
                        ' Opens a list for this bit and writes back the choice; see
                        ' menufieldsetting.
                        menufieldsetting(2)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.dialogs(352), 1) Then
                        menufieldsetting(4)
                    ElseIf menus.item(menus.curpos).name = lang.names(389) Then
                        menufieldsetting(8)
                    ElseIf menus.item(menus.curpos).name = lang.names(406) Then
                        menufieldsetting(16)
                    End If
                ElseIf page = PAGE_CALIB Then
                    If menus.item(menus.curpos).name = trimendofstring(lang.dialogs(97), 1) Then
                        menufieldsetting(32)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.dialogs(98), 1) Then
                        menufieldsetting(64)
                    End If
                ElseIf page = PAGE_TRACE Then
                    If menus.item(menus.curpos).name = trimendofstring(lang.names(136), 1) Then
                        menufieldsetting(128)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.names(89), 1) Then
                        menufieldsetting(256)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(config.glp.sampleidcaption, 1) Then
                        menufieldsetting(1024)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.names(71), 1) Then
                        menufieldsetting(2048)
                    ElseIf menus.item(menus.curpos).name = lang.names(395) Then
                        menufieldsetting(4096)
                    End If
                ElseIf page = PAGE_READ Then
                    If menus.item(menus.curpos).name = lang.names(17) Then
                        menufieldsetting(8192)
                    ElseIf menus.item(menus.curpos).name = lang.names(53) Then
                        menufieldsetting(16384)
                    ElseIf menus.item(menus.curpos).name = lang.names(22) Then
                        menufieldsetting(32768)
                    ElseIf menus.item(menus.curpos).name = lang.names(212) Then
                        menufieldsetting(65536)
                    ElseIf menus.item(menus.curpos).name = lang.names(25) Then
                        menufieldsetting(131072)
                    ElseIf menus.item(menus.curpos).name = lang.names(54) Then
                        menufieldsetting(262144)
                    End If
                End If

                ' Refreshes the yes/no or all/set/none values so the change shows before the
                ' redraw below.
                menuupdate()
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And 12) <> 0 Then
                If page = PAGE_INSTR Then
                    If menus.item(menus.curpos).name = lang.names(388) Then
                        togglefieldsetting(2)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.dialogs(352), 1) Then
                        togglefieldsetting(4)
                    ElseIf menus.item(menus.curpos).name = lang.names(389) Then
                        togglefieldsetting(8)
                    ElseIf menus.item(menus.curpos).name = lang.names(406) Then
                        togglefieldsetting(16)
                    End If
                ElseIf page = PAGE_CALIB Then
                    If menus.item(menus.curpos).name = trimendofstring(lang.dialogs(97), 1) Then
                        togglefieldsetting(32)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.dialogs(98), 1) Then
                        togglefieldsetting(64)
                    End If
                ElseIf page = PAGE_TRACE Then
                    If menus.item(menus.curpos).name = trimendofstring(lang.names(136), 1) Then
                        togglefieldsetting(128)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.names(89), 1) Then
                        togglefieldsetting(256)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(config.glp.sampleidcaption, 1) Then
                        togglefieldsetting(1024)
                    ElseIf menus.item(menus.curpos).name = trimendofstring(lang.names(71), 1) Then
                        togglefieldsetting(2048)
                    ElseIf menus.item(menus.curpos).name = lang.names(395) Then
                        togglefieldsetting(4096)
                    End If
                ElseIf page = PAGE_READ Then
                    If menus.item(menus.curpos).name = lang.names(17) Then
                        togglefieldsetting(8192)
                    ElseIf menus.item(menus.curpos).name = lang.names(53) Then
                        togglefieldsetting(16384)
                    ElseIf menus.item(menus.curpos).name = lang.names(22) Then
                        togglefieldsetting(32768)
                    ElseIf menus.item(menus.curpos).name = lang.names(212) Then
                        togglefieldsetting(65536)
                    ElseIf menus.item(menus.curpos).name = lang.names(25) Then
                        togglefieldsetting(131072)
                    ElseIf menus.item(menus.curpos).name = lang.names(54) Then
                        togglefieldsetting(262144)
                    End If
                End If

                menuupdate()
                menus.action = classmenu.menuaction.none
            End If
        End If
        ' Runs for a quit action, or when quittomeasurementdisplay is any value other than zero.
        If ((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay Then
            If page = PAGE_MAIN Then
                menus.action = classmenu.menuaction.quit
                ' Quitting from the main page ends the dialog.
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Else
                ' From a group page, a plain quit goes back to the main page; any other
                ' quittomeasurementdisplay value closes the form directly.
                If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
                    page = PAGE_MAIN
                    ' init is True so the group page's extra items are cleared before the main
                    ' items are rebuilt.
                    setuptext(True)
                    ' Puts the cursor back on the group that was opened.
                    menus.curpos = cl
                    menus.action = classmenu.menuaction.none
                Else
                    menus.action = classmenu.menuaction.quit
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK

                End If
            End If
        End If

        ' When not quitting, the page is rebuilt from scratch, so values changed above are shown,
        ' and timers restart.
        If menus.action <> classmenu.menuaction.quit Then
            setuptext()

            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub
#End Region

#Region "Keyboard Events"
    ''' <summary>
    ''' Character keys go to the menu first; only if that sets an action does menuactions run.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Key-down only gives the matching soft button its pressed colour; the action happens on
    ''' key-up via MouseUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                picboxSoftB_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                picboxSoftC_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Skips one key-up when a held button was flagged, so a held key does not also trigger its
        ' release action.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    ' MouseUp restores the colour and calls the Click handler, so F1 or Escape
                    ' ends up as a quit action.
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.Left
                    ' Left/Right only act on items with flag bit 2 set; otherwise the key does
                    ' nothing.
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
            buttonheld = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Full repaint: background, frame, then the menu on the paint Graphics rather than the cached
    ''' g.
    ''' </summary>
    Private Sub MenuSetupRecordingCSV_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Saves the recorded key statistics once the form has closed.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub

    Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        g.Dispose()
    End Sub

#Region "PicBox Events - Button presses"
    ''' <summary>
    ''' Soft key A is always quit; menuactions decides whether that returns to the main page or
    ''' closes.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Moving the cursor changes no values, so only the menu is redrawn, not the header or
        ' items.
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key D selects the current item, the same path as Enter via key-up.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub


    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Called with e = Nothing from the key-up handler, and passes it on to Click, which does not
    ''' use it.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button draws its label from lang.keyrefs: 1 for A, 6 for B, 7 for C, 8 for D.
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

#End Region

#Region "Timer Events - Update header and check for idle exit"
    ''' <summary>
    ''' Redraws the header bitmap with the current title and reassigns it so the picture box shows
    ''' it.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' actionIdleExit sets up the menu state for leaving, and menuactions then handles it like a
    ''' key action.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
#End Region

#Region "Field Setting"
    ''' <summary>
    ''' Shows yes or no for one single-bit field of limsoutputfields.
    ''' </summary>
    Sub menuvalues(ByVal menuitem As Integer, ByVal field As Integer)
        If (config.record.limsoutputfields And field) Then
            menus.item(menuitem).value = "yes"
        Else
            menus.item(menuitem).value = "no"
        End If

    End Sub

    Sub menuvaluesset(ByVal menuitem As Integer, ByVal fields As Integer)
        ' all if every bit of the group is set, set if only some are, none if none; e.g. fields 96
        ' with only bit 32 set gives 32 ≠ 96 but nonzero, so "set".
        If (config.record.limsoutputfields And fields) = fields Then
            menus.item(menuitem).value = "all"
        ElseIf config.record.limsoutputfields And fields Then
            menus.item(menuitem).value = "set"
        Else
            menus.item(menuitem).value = "none"
        End If

    End Sub

    ''' <summary>
    ''' field must be a single bit so that the current value comes out as 0 or 1 for the list.
    ''' </summary>
    Sub menufieldsetting(ByVal field As Integer)

        ' Masking then dividing gives 1 when the bit is set and 0 otherwise; the / yields a
        ' Double, hence CInt.
        Dim work As Integer = CInt((config.record.limsoutputfields And field) / field)
        ' Shows a list under the current item's name, starting from the current 0/1 value, and the
        ' result is written back below.
        alist.autolist(work, menus.item(menus.curpos).name, 2, 2)
        ' Subtraction binds tighter than And, so this is x And (&H7FFFFFFF - field): it clears the
        ' bit (and bit 31), then adds it back if work is 1, e.g. x=98, field=32, work=0 gives 66.
        config.record.limsoutputfields = (config.record.limsoutputfields And &H7FFFFFFF - field) + (work * field)
    End Sub

    ''' <summary>
    ''' Same read and write as menufieldsetting, but flips the bit instead of asking.
    ''' </summary>
    Sub togglefieldsetting(ByVal field As Integer)

        Dim work As Integer = CInt((config.record.limsoutputfields And field) / field)
        If work = 0 Then
            work = 1
        Else
            work = 0
        End If
        ' Same clear-then-add write as menufieldsetting; e.g. x=66, field=32 gives 66 + 32 = 98.
        config.record.limsoutputfields = (config.record.limsoutputfields And &H7FFFFFFF - field) + (work * field)
    End Sub
#End Region

End Class
