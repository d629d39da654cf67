' Runs the backup-maintenance menu screen, which has four items: backup now, backup frequency,
' backup destination and the date of the last backup. Keys, soft buttons and the idle timer all
' set the shared menus.action and route through menuactions. menuactions applies the selection to
' config.maint, saves and logs any change, and then either redraws the screen or closes the form
' with Cancel. Load fills the localized arrays before setuptext, because menuupdate indexes them
' by the stored config values. The graphics handle g is recreated on each load and disposed with
' the form.
Imports ADP400.globals

Public Class MenuMaintenanceBackup


#Region " Variables "

    ''' <summary>
    ''' Off-screen header image, 480 pixels wide. The header timer redraws it on each tick and
    ''' assigns it to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' Key statistics for this form, keyed by the form's ToString text and saved when the form
    ''' closes.
    ''' </summary>
    Dim stats As New ADP400.stats.classStatsForm(Me.ToString())

    ''' <summary>
    ''' Drawing surface used by drawmenu outside the Paint event. It is replaced on each Load
    ''' because a form that is shown again gets a new window.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics

    ''' <summary>
    ''' Set up on Load and kicked on every key or button press. When it fires, it forces a pass
    ''' through menuactions.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer

    ''' <summary>
    ''' The defaults are overwritten with language text on Load. The index is
    ''' config.maint.backupdestination, so the order must stay usb then ftp, matching
    ''' backupDestination in menuactions.
    ''' </summary>
    Dim strDestination() As String = New String() {"usb", "ftp"}
    ''' <summary>
    ''' Indexed by config.maint.backupscheduled from 0 to 3, in the same order as backupsettings(1)
    ''' to backupsettings(4) in menuactions.
    ''' </summary>
    Dim strScheduled As String() = New String() _
    {"none", "daily", "weekly", "monthly"}

    ''' <summary>
    ''' This class never sets it. When it is true, the next KeyUp is swallowed and the flag is
    ''' cleared.
    ''' </summary>
    Public buttonheld As Boolean

#End Region

#Region " Form Loading Code "

    ''' <summary>
    ''' Stops both timers so that neither the header redraw nor the idle exit fires against a
    ''' closing form.
    ''' </summary>
    Private Sub MenuMaintenanceBackup_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    ''' <summary>
    ''' The arrays are localized before setuptext(True) because its menuupdate call reads them. The
    ''' timers start only after the first full draw.
    ''' </summary>
    Private Sub MenuMaintenanceBackup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        'Always ensure the pop-up field is invisible once the form is loading.
        picPopup.Visible = False

        'Other language values
        strDestination(0) = lang.values(117)
        strDestination(1) = lang.values(175)
        strScheduled(0) = lang.values(7)
        strScheduled(1) = lang.values(176)
        strScheduled(2) = lang.values(177)
        strScheduled(3) = lang.values(178)

        ' Passing True clears the shared menu before the items are rebuilt.
        setuptext(True)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Copies the current config into each item's display value. The stored bytes index the arrays
    ''' directly, so a frequency outside 0-3 or a destination outside 0-1 throws here.
    ''' </summary>
    Sub menuupdate()
        menus.item(1).value = Me.strScheduled(config.maint.backupscheduled)
        menus.item(2).value = Me.strDestination(config.maint.backupdestination)
        ' Item 3 shows the last backup time, formatted with the current date format.
        menus.item(3).value = config.maint.backuplast.ToString(config.datetime.currentdateformat())
    End Sub

    ''' <summary>
    ''' Handles the pending menus.action. Both timers are paused for the whole pass and restarted
    ''' only if the form is not quitting.
    ''' </summary>
    Sub menuactions()

        ' Log labels sit one slot higher than the stored frequency. For example, frequency 2 logs
        ' backupsettings(3), "weekly". These strings stay in English whatever the display
        ' language.
        Dim backupsettings(4) As String : backupsettings(0) = "off" : backupsettings(1) = "none" : backupsettings(2) = "daily" : backupsettings(3) = "weekly" : backupsettings(4) = "monthly"
        Dim backupDestination As String() = {"usb", "ftp"}

        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Items with flag bit 4 set skip selection handling, but the quit check below still runs
        ' for them.
        If ((menus.item(menus.curpos).flags And 4) = 0) Then

            If (menus.action And classmenu.menuaction.selected) Then

                'Its better too that we always perform an immediate 'save', that way if the user presses the 'excape'
                'button within the list options, and a change has been made, we can safely make the action still.

                Select Case menus.curpos

                    Case 0

                        ' Runs an immediate backup and passes the pop-up box for it to use.
                        config.maint.backupnow(picPopup)

                    Case 1

                        ' The old value is kept so that saving, logging and the reminder update
                        ' happen only when the list actually changes the frequency.
                        Dim oldbackupscheduled As Byte = config.maint.backupscheduled
                        alist.autolistfromarray(config.maint.backupscheduled, (menus.item(menus.curpos).name), strScheduled, False)

                        ' The reminder is recalculated from the last backup date and the new
                        ' frequency before the save, so both are written together.
                        If (config.maint.backupscheduled <> oldbackupscheduled) Then
                            'Update the BACKUP REMINDER [14/01/08]
                            config.calc_filterreminder(config.maint.backupreminder, config.maint.backuplast, config.maint.backupscheduled)
                            config.maint.save(False)
                            syslog.add((classsyslog.types.CONF), "Backup Frequency changed to " + backupsettings(config.maint.backupscheduled + 1))
                        End If

                    Case 2

                        Dim oldBackupDestination As Byte = config.maint.backupdestination
                        alist.autolistfromarray(config.maint.backupdestination, (menus.item(menus.curpos).name), strDestination, False)

                        If (config.maint.backupdestination <> oldBackupDestination) Then
                            config.maint.save(False)
                            syslog.add((classsyslog.types.CONF), "Backup Destination changed to " + backupDestination(config.maint.backupdestination))
                        End If
                End Select

                ' Refreshes the displayed values even when nothing changed.
                menuupdate()

                ' Clears the action so the checks below do not see it as a pending selection.
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.levelup Or classmenu.menuaction.timeout)) Then


            End If

        End If

        ' Quits when the action has the quit bit or the flag to return to the measurement display
        ' is set. Any nonzero result of the Or counts as true. Forcing the action to quit also
        ' skips the redraw block.
        If (CShort((menus.action And classmenu.menuaction.quit)) Or CByte(menus.quittomeasurementdisplay)) Then
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' Every action other than quit rebuilds the text, redraws header and menu, and restarts
        ' both timers.
        If (menus.action <> classmenu.menuaction.quit) Then

            'An action has taken place. Recalculate and redraw !
            setuptext()

            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

            menus.drawmenu(g)

            timerUpdateHeader.Enabled = True

            menus.kickIdleExit(timerIdleExit)

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the title and the four items. Clearing the menu first happens only when init is
    ''' True; count must stay 4 to match items 0-3.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)

        If (init) Then
            menus.clear(True)
        End If

        menus.title = lang.names(432)

        menus.item(0).setup(lang.names(433), 0, "")
        menus.item(1).setup(lang.names(434), 1, "")
        menus.item(2).setup(lang.names(370), 1, "")
        menus.item(3).setup(lang.names(425), 5, "")

        menus.count = 4

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()

    End Sub

#End Region

#Region " Button Clicks "

    ''' <summary>
    ''' Keys arrive here after the idle kick. The shared menu decides the action, and any nonzero
    ''' action is processed at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)

        'If an action to the key has been made, then going through the whole process again anyway.
        If (menus.action) Then
            menuactions()
        End If

    End Sub

    ''' <summary>
    ''' Maps F1-F4 and Escape, Up, Down and Enter onto the soft buttons' pressed look. The actions
    ''' themselves fire on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)
        End Select

    End Sub

    ''' <summary>
    ''' Fires the soft button action on release, or swallows one release while buttonheld is set.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        If (Not buttonheld) Then

            Me.stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.Left
                    ' Left and Right only act on items with flag bit 2 set. On any other item they
                    ' do nothing.
                    If ((menus.item(menus.curpos).flags And 2) <> 0) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Windows.Forms.Keys.Right
                    If ((menus.item(menus.curpos).flags And 2) <> 0) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select

        Else

            buttonheld = False

        End If

    End Sub

    ''' <summary>
    ''' Clears the form, draws the frame and draws the menu on the Paint surface instead of the
    ''' cached g.
    ''' </summary>
    Private Sub MenuMaintenanceBackup_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)

    End Sub

    ''' <summary>
    ''' Statistics are written once, after the form has closed.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Me.stats.save()
    End Sub

    ''' <summary>
    ''' Releases the cached drawing surface. The null check keeps a second Disposed event harmless.
    ''' </summary>
    Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If (g IsNot Nothing) Then
            g.Dispose()
            g = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Soft button A always quits through menuactions, which closes the form with Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit

        menuactions()
    End Sub

    ''' <summary>
    ''' Up and Down only move the cursor and redraw; they never pass through menuactions.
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

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected

        menuactions()
    End Sub

    ''' <summary>
    ''' KeyDown also calls this with a null event argument, which only the button colour change
    ''' follows.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        ' The event argument passed on is null when the call came from a key. The click handlers
        ' ignore it.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        globals.drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(lang.keyrefs(6), e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        globals.drawbutton(lang.keyrefs(7), e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(lang.keyrefs(8), e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header bitmap from the title and pushes it to the picture box on every tick.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Sets the idle-exit action on the shared menu, then processes it like any other action.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub

#End Region

End Class
