' A menu screen with five data entries: opening the saved-results and system-log dialogs, copying
' or moving files to a USB disk, and exporting saved results plus the system log as CSV files with
' MD5 log entries. Key, soft-button and idle-timer events set action flags on the shared menus
' object, and menuactions then runs the chosen entry. It also decides whether the form closes, and
' if it stays open it restores and redraws the menu. setuptext must build the five items before
' menuupdate can mark some of them inactive, and two timers run alongside: one for the header and
' one for the idle exit.
Imports System.Drawing
Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Reflection.Assembly

Public Class MenuData

    Dim presetmenuindex As Integer = 61
    ''' <summary>
    ''' The header image is 480 pixels wide and headerheight tall, and is shared by screenchanged
    ''' and the header timer, which redraws it and reassigns it to the picture box.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Used for drawing outside Paint events: the progress popup in menuactions and the menu
    ''' redraws after soft-button clicks.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics

    ''' <summary>
    ''' WithEvents lets timerIdleExit_Tick handle its ticks; it is set up in Load, kicked on each
    ''' key or button press, and disabled while menuactions runs.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer

    ''' <summary>
    ''' When True, the next KeyUp is swallowed: it only clears this flag instead of acting on the
    ''' key.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' The order is layout, colours, menu text and rights, header drawing, then the header timer,
    ''' with the idle exit set up last.
    ''' </summary>
    Private Sub MenuData_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        picExporting.BackColor = backgroundcolour
        ' Hidden until the export and clear routines, which receive it as an argument, need it.
        picExporting.Visible = False
        setuptext(True)
        menuupdate()
        screenchanged(picboxHeaderInfo, _
                      headerbitmap, _
                      labTitle, _
                      True, _
                      False)
        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Public Sub menuupdate()
        ' Rights form a bit mask; a user without the DATA bit gets the inactive flag ORed onto
        ' items 1 to 4, which keeps their other bits and leaves item 0 usable.
        If (users.member(users.loggedin).rights And classusers.enumrights.DATA) = 0 Then
            menus.item(1).flags = menus.item(1).flags Or classmenu.menuflags.inactive
            menus.item(2).flags = menus.item(2).flags Or classmenu.menuflags.inactive
            menus.item(3).flags = menus.item(3).flags Or classmenu.menuflags.inactive
            menus.item(4).flags = menus.item(4).flags Or classmenu.menuflags.inactive
        End If
        ' Here flags are assigned rather than ORed, so items 2 and 3 end up with inactive as their
        ' only flag.
        If pdfoutput.localfilesavailable = False Then
            menus.item(2).flags = classmenu.menuflags.inactive
            menus.item(3).flags = classmenu.menuflags.inactive
        End If
    End Sub

    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        menus.clear(True)

        menus.title = lang.titles(55)

        ' Item positions must match menuupdate, which addresses items 1 to 4 by index, and the
        ' names must match the Select Case in menuactions, which dispatches on the item name text.
        menus.item(0).setup(lang.names(13), 0, "")
        menus.item(1).setup(lang.names(196), 0, "")
        menus.item(2).setup(lang.names(423), 0, "")
        menus.item(3).setup(lang.names(424), 0, "")
        menus.item(4).setup(lang.names(285), 0, "")

        ' The count is five, matching the items set up above.
        menus.count = 5

        labTitle.Text = menus.title

        ' Reapplied after the items are rebuilt so the new item set reflects rights and local file
        ' availability.
        menuupdate()
    End Sub

    ''' <summary>
    ''' Runs whatever menus.action holds after a key, a button or an idle tick. Both timers are off
    ''' for the whole call, so no header redraw or idle exit can fire during dialogs or long copies,
    ''' and they are restarted only if the form stays open.
    ''' </summary>
    Public Sub menuactions()
        Dim m As String
        Dim tempmenu As New classmenu
        Dim doit As Boolean
        Dim msret As Integer
        Dim md5hash(15) As Byte

        ' The generic failure text shown when a USB copy or move fails.
        m = lang.dialogsnext(227, 1)
        doit = False

        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Snapshot of the shared menu state, restored before the redraw when the form stays open.
        menus.backupto(tempmenu)
        Dim exportresults As Boolean
        Dim curdatetime As DateTime
        Dim filename As String
        Dim logfilteroptionsresult As classconfig.classlogoptions.classfilteroptions
        Dim logfilteroptionssyslog As classconfig.classlogoptions.classfilteroptions
        Dim dir As String
        ' An inactive item ignores both selection and left/right, but the quit check further down
        ' still runs.
        If 0 = (menus.item(menus.curpos).flags And classmenu.menuflags.inactive) Then
            If (menus.action And classmenu.menuaction.selected) Then
                ' Dispatch is by display text, so each case must use the same lang.names entry as
                ' setuptext.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(13)
                        My.Forms.MenuDataSaved.ShowDialog()
                    Case lang.names(196)
                        My.Forms.MenuDataSyslog.ShowDialog()

                    Case lang.names(423)    'Copy all data to USB
                        DrawPopupMessage(Me.g, lang.dialogs(661) & " -> " & lang.names(215) & "...", stdfont, "")
                        If usbdisk.copyfiles() Then
                            ' A successful copy closes this screen; a failure leaves it open and
                            ' shows m.
                            menus.action = classmenu.menuaction.quit
                            syslog.add(classsyslog.types.custom, "Files copied to USB.")
                        Else
                            msgpopup.showdialog(lang.dialogs(9), _
                                             m, _
                                             lang.keyrefsmuli(1, 0, 0, 0), _
                                             3, False, False, False, False, False, False, False)
                        End If

                    Case lang.names(424)    'Move all data to USB
                        DrawPopupMessage(Me.g, lang.dialogs(662) & " -> " & lang.names(215) & "...", stdfont, "")
                        If usbdisk.movefiles() Then
                            menus.action = classmenu.menuaction.quit
                            syslog.add(classsyslog.types.custom, "Files moved to USB.")
                        Else
                            msgpopup.showdialog(lang.dialogs(9), _
                                             m, _
                                             lang.keyrefsmuli(1, 0, 0, 0), _
                                             3, False, False, False, False, False, False, False)
                        End If

                    Case lang.names(285)    'Export saved results & system log
                        doit = True
                        exportresults = False

                        ' The return value is the pressed key: 1 cancels, 4 exports and then
                        ' clears the exported results, and any other value exports without
                        ' clearing.
                        msret = msgpopup.showdialog(menus.selecteditem.name, lang.dialogsnext(663, 1), _
                                             lang.keyrefsmuli(1, 0, 18, 19), 4, False, False, False, False, False, False, False)
                        Me.Refresh()
                        If msret = 4 Then
                            exportresults = True
                        ElseIf msret = 1 Then
                            doit = False
                        End If

                        If doit Then
                            ' Both filters select every record for export.
                            logfilteroptionsresult = New classconfig.classlogoptions.classfilteroptions
                            logfilteroptionsresult.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.all
                            logfilteroptionssyslog = New classconfig.classlogoptions.classfilteroptions
                            logfilteroptionssyslog.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.all
                            filename = ""
                            dir = ""


                            curdatetime = Now
                            ' Export needs exactly one USB disk. Zero disks, several disks or a
                            ' failed name lookup all drop to the error popups below.
                            If usbdisk.noofusbdisks(True) = 1 Then
                                If usbdisk.singleusbdiskname(dir) Then
                                    ' The year is padded to four digits and the month to two. For
                                    ' serial S1 in month 3 the path is the disk name followed by
                                    ' \S1\Exported\<year>\03\.
                                    dir &= "\" & instrument.serialno & "\Exported\" & curdatetime.Year.ToString("0000") & "\" & curdatetime.Month.ToString("00") & "\"
                                Else
                                    doit = False
                                End If
                            Else
                                doit = False
                            End If

                            If doit Then
                                ' Both file names use the same curdatetime, so one export's
                                ' results file and syslog file share a stamp; at 14:05:09 the
                                ' names end in _140509_savedresults.csv and _140509_syslog.csv.
                                filename = instrument.serialno & "_" & curdatetime.ToString("yyMMdd_HHmmss") & "_savedresults.csv"
                                doit = result.exporttocsv(picExporting, _
                                                          PictureBoxWait, _
                                                          filename, _
                                                          dir, _
                                                          logfilteroptionsresult)

                                ' The log entry with the file name and MD5 is written only when
                                ' hashing succeeds.
                                If Md5HashCalcAndWriteFile(dir & filename, md5hash) Then
                                    syslog.add(classsyslog.types.export, "Saved results exported (File " & filename & ", MD5 " & Md5HashFormat(md5hash) & ")")
                                End If

                            Else
                                ' The message depends on a fresh disk count: zero disks gets one
                                ' message, and any other count, such as several disks or a failed
                                ' name lookup, gets the other.
                                If usbdisk.noofusbdisks(True) = 0 Then
                                    msgpopup.showdialog(lang.dialogs(9), _
                                                        lang.dialogsnext(218, 1), _
                                                        lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
                                Else
                                    msgpopup.showdialog(lang.dialogs(9), _
                                                        lang.dialogsnext(224, 2), _
                                                        lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
                                End If

                            End If

                            ' Clearing uses the same all-records filter and runs only if the
                            ' results export succeeded and the user pressed the clearing option.
                            If doit And exportresults Then
                                result.clearfiltered(picExporting, _
                                                     PictureBoxWait, _
                                                     logfilteroptionsresult)
                                syslog.add(classsyslog.types.custom, "Exported saved results cleared.")
                            End If

                            ' The system log is exported only if the results step succeeded, and
                            ' its name differs only by suffix.
                            If doit Then
                                filename = instrument.serialno & "_" & curdatetime.ToString("yyMMdd_HHmmss") & "_syslog.csv"
                                doit = syslog.exporttocsv(picExporting, _
                                                          PictureBoxWait, _
                                                          filename, _
                                                          dir, _
                                                          False, _
                                                          logfilteroptionssyslog)

                            End If

                            If doit Then
                                If Md5HashCalcAndWriteFile(dir & filename, md5hash) Then
                                    syslog.add(classsyslog.types.export, "System Log exported (File " & filename & ", MD5 " & Md5HashFormat(md5hash) & ")")
                                End If
                            End If
                        End If

                End Select

                ' Resets the action so the next key starts fresh, but keeps quit so the checks
                ' below can close the form.
                If menus.action <> classmenu.menuaction.quit Then menus.action = classmenu.menuaction.none
            Else
                ' Left and right reach here only for items flagged pdl, as KeyUp checks; this
                ' branch only clears the action.
                If menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then
                    Dim curpos As Integer
                    curpos = menus.curpos
                    'Do nothing.

                    menus.action = classmenu.menuaction.none
                End If
            End If
        End If

        ' A dma action is left untouched. Since And binds tighter than Or, the next test is
        ' (action And quit) Or quittomeasurementdisplay, and either one closes the form with
        ' Cancel.
        If menus.action And (classmenu.menuaction.dma) Then
        ElseIf menus.action And classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' Only a form that stays open gets its menu snapshot restored, its flags reapplied, the
        ' header and menu redrawn, and its timers restarted.
        If menus.action <> classmenu.menuaction.quit Then

            menus.restorefrom(tempmenu)
            menuupdate()

            screenchanged(picboxHeaderInfo, _
                          headerbitmap, _
                          labTitle, _
                          True, _
                          False)
            menus.drawmenu(g)

            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Records the key for stats, lets menus interpret it, and runs menuactions when any action bit
    ''' is set.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' KeyDown only shows the matching soft button as pressed; the action happens on KeyUp through
    ''' the MouseUp handlers. F1 to F4 map to the same buttons as Escape, Up, Down and Enter.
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
    ''' Releasing a mapped key releases its soft button, whose MouseUp runs the click handler. Left
    ''' and Right act only on items carrying the pdl flag.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If buttonheld = False Then

            stats.recordkey(e.KeyCode, statskeyheld.notheld)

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
                    If (menus.item(menus.curpos).flags And classmenu.menuflags.pdl) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And classmenu.menuflags.pdl) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Each repaint clears to the back colour and redraws the frame and the menu.
    ''' </summary>
    Private Sub MenuData_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        With e
            .Graphics.Clear(Me.BackColor)
            drawmenuframe(.Graphics, True)
            menus.drawmenu(.Graphics)
        End With
    End Sub

    ''' <summary>
    ''' Keypress statistics are saved when the form closes.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub


    ''' <summary>
    ''' The Click handlers have no Handles clause, so they run only from the MouseUp handlers, which
    ''' KeyUp also calls. A quits through menuactions.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Up and down only move the cursor and redraw with g; they do not go through menuactions.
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
    ''' D selects the current item, which menuactions then dispatches by name.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' The DOWN colour marks the button as pressed until MouseUp restores the UP colour.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown( _
                     ByVal sender As Object, _
                     ByVal e As System.Windows.Forms.MouseEventArgs) _
                Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The UP colour is restored before the click handler runs, so the button no longer looks
    ''' pressed even if that handler opens a dialog or closes the form.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp( _
                     ByVal sender As Object, _
                     ByVal e As System.Windows.Forms.MouseEventArgs) _
                Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The button labels come from lang.keyrefs entries 1, 6, 7 and 8 for buttons A to D.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), _
                   e.Graphics, _
                   picboxSoftA, _
                   stdfont, _
                   stdpen, _
                   stdbrush, _
                   enumButtonTypes.middleleft)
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

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), _
                   e.Graphics, _
                   picboxSoftB, _
                    stdfont, _
                    stdpen, _
                    stdbrush, _
                    enumButtonTypes.middleleft)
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

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), _
                   e.Graphics, _
                   picboxSoftC, _
                    stdfont, _
                    stdpen, _
                    stdbrush, _
                    enumButtonTypes.middleleft)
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


    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), _
                   e.Graphics, _
                   picboxSoftD, _
                    stdfont, _
                    stdpen, _
                    stdbrush, _
                    enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header into the shared bitmap and reassigns it as the Image so the picture box
    ''' shows the new content.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' menus sets the idle-exit action, then menuactions handles it like a key press and closes the
    ''' form if the result is quit.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
