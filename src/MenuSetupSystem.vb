' Runs the system setup menu: a keyboard or soft-button driven list of Language, Time & Date,
' Colour, Clone config and, when the instrument uses a peltier, Temperature. Key and button events
' all arrive at menuactions, which pauses both timers, saves the shared menus state, runs the
' chosen item, and then either closes the form or restores and redraws the menu. Two timers drive
' the form: one redraws the header bitmap and the other ends the menu after a period with no
' input. Every input handler restarts the idle timer. Clone config walks the user from a single
' USB disk to an instrument folder and then to a backup, and clones the configuration from it.
Imports ADP400.colourandconnect

Public Class MenuSetupSystem

#Region "Variables"

    ' Public Dim's
    Public buttonheld As Boolean

    'Private Dim's
    Private languages() As String
    ''' <summary>
    ''' Header image, 480 pixels wide and globals.headerheight tall; it is redrawn on each header
    ''' timer tick and shown in picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(240 * 2, globals.headerheight)
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Created while the form is being constructed; Load replaces it and Disposed releases it.
    ''' Redraws outside Paint go through it.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()

    ' Timer for idle system exit: 
    Private WithEvents timerIdleExit As New Timer

#End Region

#Region "Sub/Functions"

    ''' <summary>
    ''' Layout, colours, menu text, header and timers are set up each time the form loads;
    ''' setuptext(True) clears the menu before its items are rebuilt.
    ''' </summary>
    Private Sub MenuSetupSystem_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        'Hide the popup picbox:
        picPopup.Visible = False
        setuptext(True)
        ' Init the Header
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        ' Setup idle system exit
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Item 0 is Language, so its value column shows the selected language; setuptext calls this
    ''' after rebuilding the items.
    ''' </summary>
    Public Sub menuupdate()
        menus.item(0).value = selectedlanguageinlocal
    End Sub

    ''' <summary>
    ''' Central dispatcher for the current menus.action. Both timers are stopped first so that
    ''' header redraws and idle exits cannot fire while a child dialog or list is open. The menu
    ''' state is saved to mtemp so that it can be restored afterwards.
    ''' </summary>
    Public Sub menuactions()
        Dim mtemp As New classmenu
        Dim s, s2 As String
        Dim i, i2 As Integer
        Dim arr() As String
        Dim ia(10) As Integer

        timerUpdateHeader.Enabled = False

        ' Disable idle exit
        timerIdleExit.Enabled = False

        'Save old menu parms(for quit menu action) 
        menus.backupto(mtemp)
        'Do we need to do anything?
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                'If cancelled, do nothing
                'If quit, return to maindisplay:
                s = menus.item(menus.curpos).name
                ' Items are matched by their translated name, so these lang.names indices must
                ' stay the same as the ones used in setuptext.
                If s = lang.names(31) Then
                    ' Language
                    ia = lang.selectablelanguages_index
                    ' ia holds language indices and arr holds their display strings in the same
                    ' order. i is the position of the loaded language in ia, or -1 if it is not
                    ' among the selectable languages.
                    arr = lang.selectablelanguages_string(False)
                    i = Array.IndexOf(ia, lang.englishtoindex(lang.loaded))
                    ' i2 keeps the starting position, so a language change is only acted on when
                    ' the list returns a different position.
                    i2 = i
                    alist.autolistfromarray(i, menus.item(menus.curpos).name, arr, False)
                    If alist.action = classalist.actionresult.selected Then
                        s2 = lang.languagesinenglish(ia(i))
                        If i2 <> i Then
                            ' The new language is only loaded, logged and saved to config when the
                            ' confirmation dialog returns 4. Any other answer leaves the language
                            ' unchanged.
                            If msgpopup.showdialog(menus.item(menus.curpos).name, _
                                lang.dialogsnext(7, 1), _
                                lang.keyrefsmuli(New Integer() {1, _
                                0, _
                                18, _
                                19}), 4, False, False, False, False, False, False, False) = 4 Then
                                lang.loadlanguage(s2)
                                syslog.add(classsyslog.types.application, "Language changed to " & lang.loaded.ToLower & ".")
                                config.disp.language = lang.loaded
                                config.disp.save(True)
                            End If
                        End If
                    End If
                ElseIf s = lang.names(32) Then
                    ' Time & Date
                    MenuSetupSystemTime.ShowDialog()
                ElseIf s = lang.names(16) Then
                    ' Colour
                    MenuSetupSystemDisp.ShowDialog()
                ElseIf s = lang.names(35) Then
                    ' Temperature
                    MenuSetupSystemTemp.ShowDialog()
                ElseIf s = lang.names(219) Then
                    ' Clone config
                    clonefromusb(g)
                End If

                'Exit action:
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' And binds tighter than Or, so this reads as (action And quit) Or
        ' quittomeasurementdisplay. A handled selection has already reset action to none, so it
        ' falls to the Else branch unless a return to the measurement display is pending. Setting
        ' DialogResult on the modal form closes it.
        If menus.action And classmenu.menuaction.quit Or _
        menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            DialogResult = DialogResult.Cancel
        Else
            'Move back to old menu
            menus.restorefrom(mtemp)
            setuptext()
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            ' Restart idle exit
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Items 0 to 4 are always set up, but count decides how many are used. With count 4,
    ''' Temperature (item 4) is left out when instrument.usepeltier is false.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False) '"Do a Full Init or just re-set the Items"
        ' If initializing, then optionally wipe the slate clean:
        If init = True Then menus.clear(True)
        menus.title = lang.titles(23)
        menus.item(0).setup(lang.names(31), 1, "")
        menus.item(1).setup(lang.names(32), 0, "")
        menus.item(2).setup(lang.names(16), 0, "")
        menus.item(3).setup(lang.names(219), 0, "")
        menus.item(4).setup(lang.names(35), 0, "")
        If instrument.usepeltier Then
            menus.count = 5
        Else
            menus.count = 4
        End If

        ' Set Menu Title:
        With labTitle
            .Font = stdfont
            .Text = menus.title
        End With
        ' Initialize the Menu actions:
        menuupdate()
    End Sub

    ''' <summary>
    ''' Typed characters go to the shared menu handler first. Any action it leaves non-zero is then
    ''' handled by menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        ' Kick idle exit
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' The keyboard copies the soft buttons. F1 to F4 and Escape, Up, Down and Enter map to buttons
    ''' A to D. Key down only shows the pressed colour, and key up runs the action.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Kick idle exit
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            ' F1 .. F4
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        ' When buttonheld is set, the next key up only clears the flag and performs no action or
        ' stats record.
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                ' F1 .. F4
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    ' Left and Right only produce an action on items with flag bit 2 set.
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
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Uses the Graphics from the paint event for a full repaint. Other redraws in this form draw
    ''' straight through g.
    ''' </summary>
    Private Sub MenuSetupSystem_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub

#Region "Softbutton Handles"

    ''' <summary>
    ''' Soft button A quits: menuactions sees the quit action and closes the form with
    ''' DialogResult.Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Cancel = Quit everything:
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Moves the selection up and redraws it at once, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Kick idle exit
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Kick idle exit
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    ''' <summary>
    ''' Soft button D selects the current item, which menuactions dispatches by its name.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles picboxSoftA.MouseDown
        ' Kick idle exit
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The click for each soft button is raised from its MouseUp handler, after the colour goes
    ''' back to the up state.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        ' Kick idle exit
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
        ' Kick idle exit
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
        ' Kick idle exit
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

#Region "Timer Handles"
    ''' <summary>
    ''' Copies the current title into the header bitmap and shows it again. menuactions stops this
    ''' timer while an action runs.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' The idle exit sets its action on menus, and menuactions then decides from it whether the
    ''' form closes.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Returns abort, which is set only when no disk, no instrument folder or no backup is found.
    ''' Cloning only starts after the confirmation returns 4, exactly one USB disk is present, and
    ''' the user has chosen a folder and then a backup.
    ''' </summary>
    Private Function clonefromusb(ByRef g As Graphics) As Boolean
        Dim abort As Boolean
        Dim title As String
        Dim a() As String
        Dim filename As String
        Dim i As Integer
        Dim i2 As Integer
        Dim cont As Boolean
        Dim disk As String

        title = lang.dialogsnext(227, 1)
        abort = False

        ' The current item name serves as the caption of every dialog shown from here.
        filename = menus.item(menus.curpos).name

        If msgpopup.showdialog(menus.item(menus.curpos).name, _
                      lang.dialogsnext(229, 2), _
                      lang.keyrefsmuli(New Integer() {1, _
                      0, _
                      18, _
                      19}), 3, False, False, False, False, False, False, False) = 4 Then
            ' Find number of USB Disks:
            i = usbdisk.noofusbdisks(True)
            ' With more than one disk the default title is shown. With no disk, the title is first
            ' switched to a different message.
            If i = 1 Then
                ' If one USB Disk:
                ' Get the instrument subfolders
                a = usbdisk.restoreoptionsinstr()
                If a.Length > 0 Then
                    ' If there are any SubFolders containing a \backups\ subFolder:
                    Dim retval() As String = New String() {""}
                    i2 = 0
                    i = 0
                    cont = False
                    ' Repeats the folder-then-backup selection until a backup is chosen, the list
                    ' is quit, no backups are found, or a return to the measurement display is
                    ' pending. Choosing the Exit entry goes back to the folder list.
                    Do
                        ' Ask which to use:
                        alist.autolistfromarray(i, lang.dialogs(235) & "...", a, False)
                        If alist.action = classalist.actionresult.selected Then
                            ' If user selected something:
                            If colourandconnect.usbdisk.restoreoptionsbackup(a(i), retval) Then
                                ' Get a list of backups available:
                                ReDim Preserve retval(retval.Length)
                                retval(retval.Length - 1) = lang.keyrefs(26)
                                i2 = 0
                                ' Ask which to use:
                                alist.autolistfromarray(i2, a(i), retval, False)
                                If alist.action = classalist.actionresult.selected Then
                                    ' If user selected something:
                                    If alist.items(i2).ToString = lang.keyrefs(26) Then
                                        ' If user selected the bottom option [Exit]
                                        cont = False
                                    Else
                                        ' If user selected something other than [Exit]:
                                        cont = True
                                    End If
                                End If
                            Else
                                ' No backups available
                                msgpopup.showdialog(filename, title, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                                abort = True
                            End If
                        End If
                    Loop Until cont Or alist.action = classalist.actionresult.quit Or abort Or menus.quittomeasurementdisplay
                    If cont Then
                        ' Go ahead and use this backup:
                        disk = ""
                        colourandconnect.usbdisk.singleusbdiskname(disk)
                        Me.picPopup.Visible = True
                        drawPopupPicBox(Me.picPopup, lang.dialogs(470), stdfontbold)
                        ' The backup path is built as disk\folder\Backups\backup\. For example,
                        ' disk "X:", folder "F" and backup "B" give "X:\F\Backups\B\". A
                        ' compatibility check comes first, and then usbdisk.backup(True) runs
                        ' before clonefromfolder.
                        If usbdisk.clonefoldercompatible(disk & "\" & a(i) & "\Backups\" & retval(i2) & "\", False) Then
                            drawPopupPicBox(Me.picPopup, lang.dialogsnext(236, 1), stdfontbold)
                            usbdisk.backup(True)
                            drawPopupPicBox(Me.picPopup, lang.dialogs(238) & a(i) & "...", stdfontbold)
                            If usbdisk.clonefromfolder(disk & "\" & a(i) & "\Backups\" & retval(i2) & "\") Then
                                syslog.add(classsyslog.types.config, "Configuration cloned from " & a(i) & ".")
                            Else
                                msgpopup.showdialog(filename, title, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                            End If
                        Else
                            msgpopup.showdialog(filename, lang.dialogs(474), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                        End If
                        ' The progress popup is hidden again whether the clone succeeded, failed
                        ' or was incompatible.
                        Me.picPopup.Visible = False
                    End If
                Else
                    ' No backups available if there are no subfolders
                    msgpopup.showdialog(filename, title, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                    abort = True
                End If
            Else
                If i = 0 Then title = lang.dialogsnext(218, 1)
                msgpopup.showdialog(filename, title, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                abort = True
            End If
        End If
        Return abort
    End Function

    ''' <summary>
    ''' Closed is also handled by menu_Closed above, which calls stats.save as well.
    ''' </summary>
    Private Sub MenuSetupSystem_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Save usage stats:
        stats.save()
    End Sub

    ''' <summary>
    ''' Releases the Graphics last created in Load.
    ''' </summary>
    Private Sub MenuSetupSystem_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Release the form Graphics used for menu redraws:
        g.Dispose()
    End Sub

End Class
