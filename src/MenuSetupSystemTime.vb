''' <summary>
''' Menu form for date and time settings: date format, summertime, an optional time server, and
''' either setting the clock by hand or a local offset from that server. Load copies the current
''' settings, builds the menu and starts the header and idle-exit timers. Keys, soft buttons and the
''' idle timer all set menus.action and call menuactions, which handles the current item and then
''' either redraws or finishes. On quit it shifts the clock if summertime changed, saves and logs
''' the settings if they differ from the copy, and closes with Cancel.
''' </summary>
Public Class MenuSetupSystemTime

    Private presetmenuindex As Integer = 9
    ''' <summary>
    ''' Copy of the settings taken at load. At quit it is compared with the live settings to decide
    ''' whether to save and log.
    ''' </summary>
    Private backupdatetime As New classconfig.classdatetime
    ''' <summary>
    ''' Summertime value at load. At quit a difference from it moves the clock by one hour.
    ''' </summary>
    Private last_summertime As Byte
    Private headerbitmap As New Drawing.Bitmap(480, headerheight)
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Drawing surface for menu redraws outside Paint. It is created again in Load and disposed in
    ''' menu_Closed.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics

#Region "form events"
    Private Sub MenuSetupSystemTime_Load(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles Me.Load
        g = Me.CreateGraphics   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        'make the changes reversible
        config.datetime.copycontents(backupdatetime)

        Me.BackColor = backgroundcolour
        setuptext(True)

        ' Kept before any edits so the quit branch of menuactions can detect a summertime change.
        last_summertime = config.datetime.summertime
        picPleasewait.Visible = False
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        'set up timer
        timerUpdateHeader.Enabled = True

        'set up idleexit
        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Rebuilds the four menu items. Item 3 depends on the time server: with none it is the manual
    ''' clock entry, otherwise it is the local offset entry.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        ' Only the first build from Load clears the menu; later rebuilds from menuactions
        ' overwrite items 0 to 3 in place.
        If init = True Then
            menus.clear(True)
        End If
        menus.title = lang.titles(24)

        menus.item(0).setup(lang.names(36), 3, "")
        menus.item(1).setup(lang.names(37), 1, "")
        menus.item(2).setup(lang.names(410), 1, "")

        If config.datetime.timeserver = "" Then
            menus.item(3).setup(lang.names(38), 0, "")
        Else
            menus.item(3).setup(lang.names(411), 1, "")
        End If
        menus.count = 4

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

    ''' <summary>
    ''' Fills in item values from the settings. Format and summertime index lang.values from a base,
    ''' so format 1 reads values(28) and summertime 0 reads values(2).
    ''' </summary>
    Public Sub menuupdate()
        menus.item(0).value = lang.values(27 + config.datetime.format)
        menus.item(1).value = lang.values(2 + config.datetime.summertime)

        ' Item 3 only gets a value when a server exists, because otherwise it is the manual clock
        ' entry.
        If config.datetime.timeserver = "" Then
            menus.item(2).value = lang.values(171)
        Else
            menus.item(2).value = config.datetime.timeserver
            ' Hours carry the sign and minutes are made positive, so an offset of -3:30 shows as
            ' "-03:30" and 5:45 shows as "05:45".
            menus.item(3).value = config.datetime.localtimeoffset.Hours.ToString("00") _
            & ":" & Math.Abs(config.datetime.localtimeoffset.Minutes).ToString("00")
        End If
    End Sub


    ''' <summary>
    ''' Handles whatever menus.action holds for the current item. It then either redraws the menu
    ''' and restarts the timers, or finishes the form on quit.
    ''' </summary>
    Public Sub menuactions()
        Dim offsethours As Double

        ' Both timers stay off while an item is handled so that a modal dialog opened below cannot
        ' be interrupted by a header redraw or by the idle exit calling back into this method.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Items with flag bit 4 set are not selected or toggled, but a quit request is still
        ' handled below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If menus.action And classmenu.menuaction.selected Then
                ' Items are matched by their displayed label, so each label from lang.names must
                ' be unique within this menu.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(36) 'date format'
                        ' The 27 and 2 here match the base that menuupdate adds to the format
                        ' value.
                        alist.autolist(config.datetime.format, menus.item(menus.curpos).name, 27, 2)
                    Case lang.names(37) 'summertime'
                        alist.autolist(config.datetime.summertime, menus.item(menus.curpos).name, 2, 2)
                    Case lang.names(410) 'time server, empty for none'
                        alphain.title = menus.title
                        alphain.caption = menus.item(menus.curpos).name & ":"
                        alphain.text = config.datetime.timeserver
                        alphain.allowcase = False
                        ' Allowing an empty entry is how the user removes the time server; the
                        ' flag is reset after the dialog so later uses of alphain do not inherit
                        ' it.
                        alphain.allownull = True
                        alphain.maxtextlen = 50
                        alphain.note = ""
                        alphain.showdialog()
                        alphain.allownull = False
                        If alphain.action = classalphain.alphainaction.enter Then
                            ' Trimming turns a blank entry into "", which setuptext and
                            ' synctimeserver both read as no server.
                            config.datetime.timeserver = alphain.text.Trim
                            synctimeserver()
                        End If
                    Case lang.names(38) 'set the clock by hand, only without a time server'
                        datetimein.setinstrumenttimedate()
                    Case lang.names(411) 'local time offset from the time server'
                        ' The offset is edited in decimal hours, e.g. 5:45 becomes 5.75.
                        offsethours = config.datetime.localtimeoffset.TotalHours
                        ' Accepts negative and decimal values from -12 to 14 hours.
                        If numin.showdialoglimitedrange(menus.title, menus.item(menus.curpos).name, offsethours, 32, "", classnumin.states.negative, classnumin.states.decimalpoint, -12, 14, False) = DialogResult.OK Then
                            ' Offsets are kept to whole minutes.
                            config.datetime.localtimeoffset = TimeSpan.FromMinutes(Math.Round(offsethours * 60))
                            synctimeserver()
                        End If
                End Select
                ' Clearing the action makes the quit test below fail, so the menu is redrawn and
                ' stays open.
                menus.action = classmenu.menuaction.none
            ElseIf menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then
                ' Left and right only change the date format; togglesetting switches it between 0
                ' and 1.
                If menus.item(menus.curpos).name = lang.names(36) Then
                    menus.togglesetting(config.datetime.format, 0, 1, menus.action)
                End If
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' Reached by quit from soft button A or Escape, by any path that leaves the quit bit set,
        ' or when menus requests a return to the measurement display.
        If (menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            ' A summertime change moves the clock by the hour it stands for.
            If config.datetime.summertime <> last_summertime Then
                ' Turning summertime on moves the clock forward one hour, and turning it off moves
                ' it back.
                If config.datetime.summertime = 1 Then
                    config.datetime.setclockfromdate(Now.AddHours(1))
                Else
                    config.datetime.setclockfromdate(Now.AddHours(-1))
                End If
            End If
            ' Only real changes are written and logged, so leaving without edits does not save.
            If config.datetime.different(backupdatetime) Then
                config.datetime.save()
                syslog.add(classsyslog.types.settings, "Time and date settings changed.")
            End If
            ' Setting DialogResult ends the form when it is shown modally.
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            ' setuptext runs again because item 3 changes with the time server.
            setuptext()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            ' The explicit redraw uses g because this runs outside a Paint event.
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Sets the clock from the time server at once, while the wait picture shows.
    ''' </summary>
    Private Sub synctimeserver()
        ' With no server this does nothing, so clearing the server never starts a sync.
        If config.datetime.timeserver <> "" Then
            picPleasewait.Visible = True
            ' Refresh paints the wait picture at once, because the sync call below blocks the UI
            ' thread until it returns.
            picPleasewait.Refresh()
            config.datetime.syncroniseclocktonetwork(classconfig.classdatetime.enumsyncclockmode.sync_auto, Nothing)
            picPleasewait.Visible = False
        End If
    End Sub

    'handling the keypress event (easy to get string representation)
    Private Sub menu_KeyPress(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        ' Every key press is recorded as not held before the menu handles it.
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        'deal with the idle exit timer
        menus.kickIdleExit(timerIdleExit)

        ' menus reads the character and may set an action, which menuactions then handles.
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If
    End Sub


    Private Sub menu_KeyDown(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        'deal with the idle exit timer
        menus.kickIdleExit(timerIdleExit)

        ' Key down only colours the matching soft button; the action itself runs on key up through
        ' the MouseUp handlers.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                'mimic a button push
                picboxSoftA_MouseDown(sender, Nothing)

            Case Keys.F2, Keys.Up
                'mimic a button push
                picboxSoftB_MouseDown(sender, Nothing)

            Case Keys.F3, Keys.Down
                'mimic a button push
                picboxSoftC_MouseDown(sender, Nothing)

            Case Keys.F4, Keys.Enter
                'mimic a button push
                picboxSoftD_MouseDown(sender, Nothing)

        End Select

    End Sub

    ''' <summary>
    ''' While true, the next KeyUp is ignored and clears this flag instead of acting.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub menu_KeyUp(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        If Not buttonheld Then

            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    'mimic a button push
                    picboxSoftA_MouseUp(sender, Nothing)

                Case Keys.F2, Keys.Up
                    'mimic a button push
                    picboxSoftB_MouseUp(sender, Nothing)

                Case Keys.F3, Keys.Down
                    'mimic a button push
                    picboxSoftC_MouseUp(sender, Nothing)

                Case Keys.F4, Keys.Enter
                    'mimic a button push
                    picboxSoftD_MouseUp(sender, Nothing)

                Case Keys.Left
                    ' Left and right reach menuactions only for toggleable items.
                    If menus.item(menus.curpos).flags And classmenu.flagtype.toggleable Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right
                    If menus.item(menus.curpos).flags And classmenu.flagtype.toggleable Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ' This handles the Form's Paint event.  This is called when
    ' your form is first displayed, and also when it must be re-drawn,
    ' such as when it is un-minimized or when it is no longer
    ' obscured by another window.
    Private Sub MenuSetupSystemTime_Paint(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        ' Clears to the background and then draws the frame and the menu from the current menus
        ' state.
        e.Graphics.Clear(Me.BackColor)
        'draw the frame / menubar

        drawmenuframe(e.Graphics, True)

        'draw the menu
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        ' Saves the key statistics and releases the drawing surface created in Load.
        stats.save()
        g.Dispose()

    End Sub
#End Region

#Region "button press or click events"
    'button click events
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs)

        ' Soft button A means quit, so menuactions takes its save-and-close branch.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' These Click handlers have no Handles clause; they run from the MouseUp handlers, which mouse
    ''' and keyboard both use.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Moving up only changes the cursor and redraws; no setting changes here.
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs)
        'restart goofing off
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs)
        ' Soft button D selects the current item, which menuactions matches by its label.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

#End Region

#Region "buttons"

    ''' <summary>
    ''' Mouse down only shows the pressed colour and restarts the idle exit; the action runs on
    ''' mouse up.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        'kick the idle exit
        menus.kickIdleExit(timerIdleExit)


        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' e is Nothing when this is reached from a key; the Click handler does not use it.
        Call picboxSoftA_Click(sender, e)

    End Sub

    ''' <summary>
    ''' Soft buttons take their captions from lang.keyrefs when painted.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        '"Quit"

        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        'kick the idle exit
        menus.kickIdleExit(timerIdleExit)


        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        'up arrow (string)

        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        'kick the idle exit
        menus.kickIdleExit(timerIdleExit)


        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        'down arrow (string)
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        'kick the idle exit
        menus.kickIdleExit(timerIdleExit)

        'if button is pressed set to black
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)

    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        'ok (string)
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

#End Region

#Region "timer events"
    ''' <summary>
    ''' Redraws the header into the shared bitmap and assigns it again so the picture box shows the
    ''' new content.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' The idle exit sets the menu action and runs menuactions, so whatever it sets is handled the
    ''' same way as a key press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
#End Region

End Class
