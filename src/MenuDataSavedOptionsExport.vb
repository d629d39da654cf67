' Lets the user edit the export options (format, destination, schedule and auto-clear) and shows
' the last export time read-only. Load fills the option label arrays from lang, builds the five
' menu rows through setuptext, and starts the header and idle timers. Keys, soft buttons and the
' idle timer set menus.action, and menuactions then applies it to exportoptions, refreshes the row
' values through menuupdate and redraws. A quit action, or menus.quittomeasurementdisplay, sets
' DialogResult to Cancel instead. exportoptions must be assigned before the form loads, because
' setuptext reads its fields.
Imports ADP400.stats

Public Class MenuDataSavedOptionsExport
    Private backupdisp As New classconfig.classdisp              'original version of disp in config
    ''' <summary>
    ''' Header image, 480 pixels wide, redrawn on each timerUpdateHeader tick and shown in
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)

    Private stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Used to redraw the menu outside Paint. Load creates it again and menu_Closed disposes it.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics()

    Private WithEvents timerIdleExit As New Timer()

    ''' <summary>
    ''' menuupdate indexes these arrays directly with the option values, so format and destination
    ''' must stay 0..1 and scheduled 0..3. The placeholder text is overwritten with lang text on
    ''' Load.
    ''' </summary>
    Dim strFormat() As String = {"csv", "pdf"}
    Dim strDestination() As String = {"usb", "ftp"}
    Dim strScheduled() As String = {"none", "daily", "weekly", "monthly"}

    Public title As String = ""
    Public exportoptions As classconfig.classlogoptions
    ''' <summary>
    ''' When True, the next KeyUp is swallowed: no key action runs and the flag is cleared.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuDataSavedOptionsExport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        ' Snapshot of the display settings as they were on entry to this menu.
        config.disp.copycontents(backupdisp)

        'set up text
        strFormat(0) = lang.values(173)
        ' Array position must equal the stored option value, for example format 1 shows the
        ' lang.values(118) label.
        strFormat(1) = lang.values(118)

        strDestination(0) = lang.values(117)
        strDestination(1) = lang.values(175)

        strScheduled(0) = lang.values(7)
        strScheduled(1) = lang.values(176)
        strScheduled(2) = lang.values(177)
        strScheduled(3) = lang.values(178)

        ' True clears the menu before the rows are built, so no rows from a previous screen stay
        ' in menus.
        setuptext(True)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        ' Idle timeout starts here and is pushed back by every key, mouse press and handled
        ' action.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Central dispatcher: acts on menus.action for the current row, then either closes the form or
    ''' redraws it.
    ''' </summary>
    Public Sub menuactions()
        ' Both timers stay off while the action runs, including any list picker, and are restarted
        ' only if the form stays open.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Select, left and right are ignored on rows flagged unavailable, but the quit check below
        ' still runs.
        If (menus.item(menus.curpos).flags And classmenu.menuitemflags.unavailable) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                ' Rows are matched by their lang label, so these cases must use the same
                ' lang.names indices as setuptext.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(369)
                        ' Select hands the current value and its label array to the list helper,
                        ' which offers the choices by name.
                        alist.autolistfromarray(exportoptions.format, menus.selecteditem.name, strFormat, False)
                    Case lang.names(370)
                        alist.autolistfromarray(exportoptions.destination, menus.selecteditem.name, strDestination, False)
                    Case lang.names(371)
                        alist.autolistfromarray(exportoptions.scheduled, menus.selecteditem.name, strScheduled, False)
                    Case lang.names(372)
                        ' Auto-clear has no label array here; its labels come from lang.values(2)
                        ' and (3) in menuupdate.
                        alist.autolist(exportoptions.autoclear, menus.selecteditem.name, 2, 2)
                End Select

                menuupdate()

                ' Clearing the action keeps the quit test below false unless the global quit flag
                ' is set.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case menus.item(menus.curpos).name
                    Case lang.names(369)
                        ' The bounds passed match each label array: 0..1 for format, destination
                        ' and auto-clear, 0..3 for schedule.
                        menus.togglesetting(exportoptions.format, 0, 1, menus.action)
                    Case lang.names(370)
                        menus.togglesetting(exportoptions.destination, 0, 1, menus.action)
                    Case lang.names(371)
                        menus.togglesetting(exportoptions.scheduled, 0, 3, menus.action)
                    Case lang.names(372)
                        menus.togglesetting(exportoptions.autoclear, 0, 1, menus.action)
                End Select

                menuupdate()

                menus.action = classmenu.menuaction.none
            End If
        End If

        ' The action is forced to quit so that the redraw block below is skipped and the dialog
        ' closes as Cancel.
        If ((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit

            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        If menus.action <> classmenu.menuaction.quit Then
            setuptext(False)
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Builds the five rows in a fixed order. menuupdate fills their values by the same index, so
    ''' the two methods must change together.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)

        menus.item(0).setup(lang.names(369), 3, "")
        menus.item(1).setup(lang.names(370), 3, "")
        menus.item(2).setup(lang.names(371), 3, "")
        menus.item(3).setup(lang.names(372), 3, "")
        ' Row 4 shows the last export time only; menuactions has no case for it.
        menus.item(4).setup(lang.names(373), 5, "")

        menus.count = 5
        menus.title = lang.names(16)

        labTitle.Font = stdfont

        labTitle.Text = title

        menuupdate()
    End Sub

    ''' <summary>
    ''' Turns stored option numbers into display text. For example, scheduled = 2 shows
    ''' strScheduled(2), the lang.values(177) text, and autoclear = 1 shows lang.values(3).
    ''' </summary>
    Public Sub menuupdate()
        menus.item(0).value = strFormat(exportoptions.format)
        menus.item(1).value = strDestination(exportoptions.destination)
        menus.item(2).value = strScheduled(exportoptions.scheduled)
        menus.item(3).value = lang.values(2 + exportoptions.autoclear)

        ' An unset date equals Date.MinValue (year 1), so the year test picks the none label. A
        ' real date is shown in the configured date format plus 24-hour time.
        If exportoptions.lastexported.Year > Date.MinValue.Year Then
            menus.item(4).value = exportoptions.lastexported.ToString(config.datetime.currentdateformat & " HH:mm:ss")
        Else
            menus.item(4).value = lang.values(7)    'none
        End If
    End Sub

    ''' <summary>
    ''' Character keys go to the shared menu handler. A nonzero action is treated as True and is
    ''' processed at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Me.stats.recordkeypress(e, statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)

        menus.Menu_KeyPress(sender, e)
        If menus.action Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Key down only shows a soft button as pressed. The matching KeyUp performs the press, so
    ''' holding a key does not repeat it.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Left and right act only on rows flagged onoff; otherwise the key does nothing here.
        If Me.buttonheld = False Then
            Me.stats.recordkey(e.KeyCode, statskeyheld.notheld)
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
                    If (menus.item(menus.curpos).flags And classmenu.menuitemflags.onoff) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And classmenu.menuitemflags.onoff) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' A full repaint clears the form, draws the frame and then the menu rows.
    ''' </summary>
    Private Sub MenuDataSavedOptionsExport_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Saves the key statistics gathered by this form and releases the graphics object created on
    ''' Load.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Me.stats.save()
        g.Dispose()
    End Sub

#Region "Button Procedures"
    ''' <summary>
    ''' Soft button A quits through menuactions, which sets DialogResult to Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Up and down only move the cursor and redraw; no option value changes, so menuactions is not
    ''' called.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    ''' <summary>
    ''' Soft button D selects the current row through menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub
#End Region

#Region "Button Graphics"
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The Click handlers have no Handles clause, so MouseUp, or the key handlers that call it, is
    ''' the only route to them. Key calls pass Nothing for e, which the Click handlers never read.
    ''' </summary>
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
#End Region

    ''' <summary>
    ''' Redraws the header each tick, keeping labTitle.Text as its title, and assigns it to the
    ''' picture box again.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' menus.actionIdleExit sets the pending action, and menuactions then handles it like any other
    ''' action.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
