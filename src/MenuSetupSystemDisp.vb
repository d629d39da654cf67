' Shows a display setup menu with three entries in the shared globals.menus: brightness, remote
' display on/off, and a further display configuration dialog. Load fills the menu, copies
' config.disp into backupdisp and starts the header and idle timers. Keys, soft buttons and the
' idle timer all set menus.action and then call menuactions. menuactions applies the choice, saves
' the display settings, and then either redraws the menu or closes the form with Cancel. A
' physical key only colours its soft button on key down; the action fires on key up through that
' button's MouseUp and Click handlers.
Imports System.Drawing.Imaging
Imports System.Resources
Imports ADP400.stats
Public Class MenuSetupSystemDisp

    ''' <summary>
    ''' Off-screen header image, 480 pixels wide; the header timer redraws it and assigns it to
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' Collects key statistics for this form; they are saved when the form closes.
    ''' </summary>
    Private stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Drawing surface for menu redraws made outside Paint; Load disposes it and creates it again.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Copy of the display settings taken at Load, compared on quit to decide whether a final save
    ''' is needed.
    ''' </summary>
    Dim backupdisp As New classconfig.classdisp

    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and triggers no action.
    ''' </summary>
    Public buttonheld As Boolean

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

    Private Sub MenuSetupSystemDisp_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        config.disp.copycontents(backupdisp)

        Me.BackColor = globals.backgroundcolour

        Me.setuptext(True)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)

        If init Then
            ' Clears the shared menu only on the first call, so later calls just rewrite the
            ' titles and items.
            globals.menus.clear(True)
        End If

        globals.menus.title = lang.names(16)
        ' The item names set here are the same strings menuactions matches in its Select Case, so
        ' both places must keep the same lang.names entries, and the names must stay distinct.
        globals.menus.item(0).setup(lang.names(305), 1, "")
        globals.menus.item(1).setup(lang.names(224), 1, "")
        globals.menus.item(2).setup(lang.names(3), 0, "")
        ' Only items 0 to 2 are in use.
        globals.menus.count = 3

        labTitle.Font = globals.stdfont
        labTitle.Text = globals.menus.title

        menuupdate()

    End Sub

    Sub menuupdate()

        ' For example, a backlight of 75 shows as "75%".
        globals.menus.item(0).value = config.disp.backlight.ToString + "%"
        ' The remote display setting is used directly as the index into lang.values for the on/off
        ' text.
        globals.menus.item(1).value = globals.lang.values(0 + globals.config.disp.remotedisp)

    End Sub

    Sub menuactions()

        ' Local snapshot of the shared menu, restored at the end unless the form is quitting.
        Dim backupmenu As New classmenu

        ' Both timers stay off while an action runs, so no header redraw or idle exit happens
        ' during the dialogs opened below. On quit they are never re-enabled.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        globals.menus.backupto(backupmenu)

        ' Items whose flags have bit 4 set are skipped for select, left and right handling; the
        ' quit check below still runs.
        If (globals.menus.item(menus.curpos).flags And 4) = 0 Then

            Dim prevmode As Byte = config.temp.mode

            If (menus.action And classmenu.menuaction.selected) <> 0 Then

                Select Case menus.item(menus.curpos).name
                    Case globals.lang.names(305)
                        ' Asks for a brightness limited to the range 1 to 100.
                        numin.showdialoglimitedrange(globals.menus.item(globals.menus.curpos).name, globals.lang.names(101), config.disp.backlight, 128, "", VK_5, VK_5, 1, 100, False)
                        ' Maps the 1 to 100 setting onto a hardware level of 10 to 100. For
                        ' example, 50 gives 10 + 0.5 × 90 = 55, and 1 gives 10.9, which CInt
                        ' rounds to 11.
                        Declare_RFM340_DLL.BackLight(CInt(10 + config.disp.backlight / 100 * 90))
                        config.disp.save(True)
                        globals.syslog.add(sysLOG_CONFIG, "Display brightness set to " + config.disp.backlight.ToString + ".")

                    Case globals.lang.names(224)
                        ' Lets the user pick a new remote display value from a list, writing it
                        ' into config.disp.remotedisp.
                        alist.autolist(config.disp.remotedisp, globals.menus.item(globals.menus.curpos).name, 0, 2)

                        ' Turning the viewer off waits for the process to exit before dropping the
                        ' reference. It logs only if a viewer was being tracked.
                        If config.disp.remotedisp = 0 Then
                            If process_remotedisp IsNot Nothing Then
                                If Not process_remotedisp.HasExited Then
                                    process_remotedisp.Kill()
                                    process_remotedisp.WaitForExit()
                                End If
                                process_remotedisp = Nothing
                                globals.syslog.add(sysLOG_CONFIG, "Remote Display set OFF.")
                            End If

                        Else
                            ' Starts the viewer only if none is still running, so selecting ON again
                            ' does not launch a second copy.
                            If process_remotedisp Is Nothing OrElse process_remotedisp.HasExited Then
                                process_remotedisp = New Process
                                ' Launches the remote display viewer with the "-c" argument and
                                ' keeps the returned process so it can be killed later.
                                process_remotedisp = Process.Start("\Windows\cerdisp.exe", "-c")
                                globals.syslog.add(sysLOG_CONFIG, "Remote Display set ON.")

                            End If
                        End If

                        ' Saves whether or not a viewer was actually started or stopped.
                        config.disp.save(True)

                    Case globals.lang.names(3)
                        MenuSetupSystemDispConfig.ShowDialog()

                End Select
                ' Clearing the action here means the quit check below sees only
                ' quittomeasurementdisplay, so the form stays open after a selection.
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case globals.menus.curpos
                    Case 0

                End Select
                menus.action = classmenu.menuaction.none

            End If
        End If

        If (menus.action And classmenu.menuaction.dma) <> 0 Then


        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Or globals.menus.quittomeasurementdisplay Then
            globals.menus.action = classmenu.menuaction.quit

            ' Saves only if the display settings differ from the copy taken at Load.
            If globals.config.disp.different(backupdisp) Then
                globals.config.disp.save(True)
            End If

            ' Setting DialogResult closes this modally shown form.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If


        ' Restores the menu snapshot, refreshes the displayed values and redraws the header and
        ' menu. The idle timer disabled above is handed to kickIdleExit here.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(backupmenu)
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Records the key, forwards it to the shared menu handler, and runs menuactions only if
        ' that handler leaves a non-zero action.
        Me.stats.recordkeypress(e, statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)

        globals.menus.Menu_KeyPress(sender, e)

        If globals.menus.action <> 0 Then
            Me.menuactions()
        End If
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        ' Key down only colours the matching soft button and restarts idle timing; the action
        ' waits for KeyUp.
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

        ' Each mapped key fires its soft button's MouseUp, which runs the button's Click handler
        ' with e as Nothing. The Click handlers do not use e.
        If buttonheld = False Then
            Me.stats.recordkey(e.KeyCode, statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Me.picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up
                    Me.picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down
                    Me.picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    Me.picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    ' Left and right produce an action only when the current item has flag bit 2
                    ' set.
                    If (globals.menus.item(globals.menus.curpos).flags And 2) <> 0 Then
                        menus.action = (classmenu.menuaction.left)
                        menuactions()
                    End If
                Case Keys.Right
                    If (globals.menus.item(globals.menus.curpos).flags And 2) <> 0 Then
                        menus.action = (classmenu.menuaction.right)
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    Private Sub MenuSetupSystemDisp_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Full repaint: background, frame, then the menu from the shared state.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Me.stats.save()
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key A quits. menuactions then saves changed settings and closes the form.
        globals.menus.action = classmenu.menuaction.quit
        Me.menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Soft keys B and C move the cursor up and down and redraw right away through g, without
        ' running menuactions.
        globals.menus.Menu_Up()
        globals.menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        globals.menus.Menu_Down()
        globals.menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key D selects the current item.
        globals.menus.action = classmenu.menuaction.selected
        Me.menuactions()
    End Sub

    '-----------------------------------------------------------------------------------------
    'General function for left soft key
    '-----------------------------------------------------------------------------------------
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        ' Only colours the button; the click happens on MouseUp.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    '-----------------------------------------------------------------------------------------
    'General function for left soft key
    '-----------------------------------------------------------------------------------------
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        Me.picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        Me.picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        Me.picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        Me.picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header with the current title on each tick and shows it in the header
        ' picture box.
        drawHeader(headerbitmap, Me.labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' menuactions then handles whatever action actionIdleExit leaves in the shared menu.
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
