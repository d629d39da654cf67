' Runs a diagnostics menu form with six entries, driven by four soft keys that can be clicked or
' pressed as F1–F4, Escape, Up, Down and Enter. Key and mouse events set menus.action, and
' menuactions then opens the chosen dialog, edits the setting or starts a log transfer before
' restoring and redrawing the menu. menuupdate derives the display value of the logging entry and
' whether the transfer entry is enabled, and it runs after each action so both stay current. The
' transfer copies the log folder tree to a USB disk under a timestamped folder and can then delete
' the local logs.
Imports System.IO

Public Class MenuMaintenanceDiagnostics

    Dim presetmenuindex As Integer = 57
    ''' <summary>
    ''' Reused on every header tick: drawHeader paints into it and it is then assigned to
    ''' picboxHeaderInfo, so the header area is fixed at 480 pixels wide.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    Private stats As New stats.classStatsForm(Me.ToString)
    Public buttonheld As Boolean 'Need to restrict repeats


    Private Sub MenuMaintenanceDiagnostics_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        picProgress.BackColor = backgroundcolour
        picProgress.Visible = False

        ' Set up the menu items
        setuptext(True)
        ' Draws the header once at load, so it shows before the timer's first interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    Public Sub setuptext(Optional init As Boolean = False)

        ' Clears items only on the first build; later calls overwrite items 0 to 5 in place.
        If init Then menus.clear(True)

        'First Menu
        menus.title = "Diagnostics Menu"
        menus.item(0).setup("Record Service / Inspection", 0, "")
        menus.item(1).setup("Live Raw Data...", 0, "")
        menus.item(2).setup("Temperature Probes", 0, "")
        menus.item(3).setup("Log Diagnostic Data", 1, "")
        menus.item(4).setup("Transfer Logs to USB", 0, "")
        menus.item(5).setup("Default Settings...", 0, "")

        ' Only items 0 to 5 count as part of the menu, whatever the other slots still hold.
        menus.count = 6

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()

    End Sub

    Public Sub menuupdate()
        ' Item 3 shows "temp" for any nonzero recordtempdata and "none" for zero.
        If config.service.recordtempdata <> 0 Then menus.item(3).value = "temp" Else menus.item(3).value = "none"

        ' Flag bit 4 disables the transfer entry when the log folder is absent, and menuactions
        ' then ignores a select on it; after a transfer that deletes the logs, the next call
        ' disables it again.
        If Directory.Exists("\SDMemory\ADP400\User\Logs") Then menus.item(4).flags = 0 Else menus.item(4).flags = 4

    End Sub

    Public Sub menuactions()

        Dim query As String = lang.dialogsnext(227, 1) ' Query
        Dim backupmenu As New classmenu
        Dim graphicshandle = Me.CreateGraphics

        ' Stops header redraws while a dialog or the file copy runs; the timer is turned back on
        ' only if the menu stays open.
        timerUpdateHeader.Enabled = False

        ' Backup current menu in case of change
        menus.backupto(backupmenu)

        ' Items with flag 4 set are disabled and ignore select.
        If (menus.item(menus.curpos).flags And 4) = 0 Then

            ' A select runs the entry whose name matches the current item, so the Case strings
            ' must match the text given in setuptext exactly.
            If (menus.action And classmenu.menuaction.selected) <> 0 Then

                ' deal with specific menu items
                Select Case menus.item(menus.curpos).name

                    Case "Record Service / Inspection"
                        MenuServiceToolsRecordservice.ShowDialog()

                    Case "Live Raw Data..."
                        MenuServiceToolsRawdata.ShowDialog()

                    Case "Temperature Probes"
                        MenuServiceCalibrationProbes.disablesettings = True
                        MenuServiceCalibrationProbes.ShowDialog()

                    Case "Log Diagnostic Data"
                        ' alist.autolist edits recordtempdata in place, and save then writes the
                        ' service settings so the choice persists.
                        alist.autolist(config.service.recordtempdata, "Log Temperature Data", 0, 2)
                        config.service.save(False)

                    Case "Transfer Logs to USB"
                        movelogfilestousb()

                    Case "Default Settings..."
                        MenuServiceToolsDefault.deflevel = 3
                        MenuServiceToolsDefault.ShowDialog()

                End Select

                ' Clears the action so the later quit and dma checks do not act on a select.
                menus.action = classmenu.menuaction.none


                ' Go up one level
            ElseIf (menus.action And (classmenu.menuaction.quit Or classmenu.menuaction.hotquit)) <> 0 Then
                Dim home As Integer = menus.curpos
            End If

        End If

        ' A dma action leaves DialogResult unchanged; a quit bit sets Cancel, which closes this
        ' modal form.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then
            ' nothing
        ElseIf (menus.action And (classmenu.menuaction.quit)) <> 0 Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        ' Unless the action is exactly quit, restores the menu saved at the start, so changes a
        ' sub-dialog made to menus are undone, then refreshes values and redraws.
        If menus.action <> classmenu.menuaction.quit Then
            ' Ok, no other sub has done anything, just need to redraw the menu
            menus.restorefrom(backupmenu)
            menuupdate()
            menus.drawmenu(graphicshandle)

            timerUpdateHeader.Enabled = True
        End If
        ' Runs on every path, including quit, so the graphics object from CreateGraphics is always
        ' released.
        graphicshandle.Dispose()

    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        ' Records the key for statistics before menus handles it; menuactions runs only when that
        ' handling set an action.
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)

        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If


    End Sub

    Private Sub menu_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Soft-key handlers ignore the mouse arguments, so a fixed left-button event at 0,0 is
        ' enough to reuse them for keys.
        Dim MouseArgs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)


        ' This would seem to gives key repeats. It should be technically possible to disable them.
        ' Will handle by looking up the key state, knowing that I will get a keyDOWN event

        Select Case e.KeyCode

            ' Key down only shows the pressed colour; the action runs on key up, so a held key
            ' that repeats down events does not repeat the action.
            Case Keys.F1, Keys.Escape 'Buttons 0
                picboxSoftA_MouseDown(sender, MouseArgs)
            Case Keys.F2, Keys.Up 'Buttons 1
                picboxSoftB_MouseDown(sender, MouseArgs)
            Case Keys.F3, Keys.Down 'Buttons 2
                picboxSoftC_MouseDown(sender, MouseArgs)
            Case Keys.F4, Keys.Enter 'Buttons 3
                picboxSoftD_MouseDown(sender, MouseArgs)
        End Select
    End Sub

    Private Sub menu_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim MouseArgs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' When buttonheld is True, the release is swallowed: the flag is cleared and neither the
        ' statistic nor the key action runs.
        If buttonheld = True Then
            ' Dont want to stats a held button
            buttonheld = False
            Exit Sub
        End If

        stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape 'Buttons 0
                picboxSoftA_MouseUp(sender, MouseArgs)
            Case Keys.F2, Keys.Up 'Buttons 1
                picboxSoftB_MouseUp(sender, MouseArgs)
            Case Keys.F3, Keys.Down 'Buttons 2
                picboxSoftC_MouseUp(sender, MouseArgs)
            Case Keys.F4, Keys.Enter ' Buttons 3
                picboxSoftD_MouseUp(sender, MouseArgs)
            Case Keys.Left
                ' Flag bit 2 on the current item enables the left and right arrows; without it
                ' those keys do nothing.
                If (menus.item(menus.curpos).flags And 2) <> 0 Then
                    ' Use left arrow to go up or down a level in the menu
                    menus.action = classmenu.menuaction.left
                    menuactions()
                End If
            Case Keys.Right
                If (menus.item(menus.curpos).flags And 2) <> 0 Then
                    ' Use right arrow to go up or down a level in the menu
                    menus.action = classmenu.menuaction.right
                    menuactions()
                End If


        End Select
    End Sub

    ''' <summary>
    ''' Soft key A sends quit; with the quit bit set, menuactions closes the form with Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()

    End Sub

    ''' <summary>
    ''' Up and down only move the cursor and redraw, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Menu_Up()
        Dim drawhandle = Me.CreateGraphics
        menus.drawmenu(drawhandle)
        drawhandle.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim drawhandle = Me.CreateGraphics
        menus.drawmenu(drawhandle)
        drawhandle.Dispose()

    End Sub

    ''' <summary>
    ''' Soft key D sends select, which runs the current entry unless flag bit 4 disables it.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub


    ' --------------------------------------------------
    '   Soft Key A
    ' --------------------------------------------------
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' Releasing a soft key restores its colour and then performs its click action, so the
        ' action happens on release.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)

    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Labels come from lang.keyrefs: index 1 for A, 6 for B, 7 for C and 8 for D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    ' --------------------------------------------------
    '   Soft Key B
    ' --------------------------------------------------
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)


    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ' --------------------------------------------------
    '   Soft Key C
    ' --------------------------------------------------
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN

    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    ' --------------------------------------------------
    '   Soft Key D
    ' --------------------------------------------------
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub MenuMaintenanceDiagnostics_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Repaints fully: clears to the background colour, draws the menu frame, then the items.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuMaintenanceDiagnostics_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        ' Writes the gathered key statistics when the form closes.
        stats.save()

    End Sub

    ' ======================================================================================================

    Private Sub movelogfilestousb()
        Dim complete As Boolean
        Dim userok As Boolean
        Dim usbroot As String = ""

        ' Repeats until exactly one USB disk is found or the popup returns something other than 4,
        ' which ends the loop with complete still False and skips the transfer.
        Do
            If usbdisk.singleusbdiskname(usbroot) = False Then

                complete = False

                Dim result = msgpopup.showdialog("Transfer Log Files to USB", "Please ensure that a single USB removable storage device is connected to this instrument.", ",,Retry,Cancel", 3, False, False, False, False, False, False, False)

                If result = 4 Then
                    userok = True
                Else
                    ' Fall out- ok false
                    userok = False
                End If

                ' Repaints the form after the popup closes, before the next check.
                Refresh()

            Else

                complete = True
            End If
        Loop Until complete Or (complete = False And userok = False)

        If complete = True Then
            ' Ok we should be ready to copy the file. Turn off temp data logging
            Dim logtemp As Byte = config.service.recordtempdata
            config.service.recordtempdata = 0

            ' Use the progress bar
            picProgress.Visible = True

            drawprogress(picProgress, PictureBoxWait, "Prepairing...", "")

            Dim timer As Stopwatch = New Stopwatch
            timer.Start()

            ' Allow the graps to appear for a second or so
            Do
                Threading.Thread.Sleep(100)
            Loop Until timer.ElapsedMilliseconds > 2000

            ' Target is serial number, then Logs, then a folder named from the current time as
            ' two-digit year, month, day, underscore, hours, minutes and seconds, so each transfer
            ' gets a new folder.
            complete = movefilestousb( _
                "\SDMemory\ADP400\User\Logs", _
                usbroot & "\" & instrument.serialno & "\Logs\" & Now.ToString("yyMMdd_HHmmss"))

            If complete = True Then
                Dim whatnow As Integer = msgpopup.showdialog("Transfer Log Files to USB", "Files transferred to USB." & vbCrLf & vbCrLf & "Clear the logs from the instrument?", ",,Yes,No", 4, False, False, False, False, False, False, False)
                ' A return of 4 deletes the whole local log folder tree; any other value keeps the
                ' logs.
                If whatnow = 4 Then
                    Directory.Delete("\SDMemory\ADP400\User\Logs", True)
                End If
            End If


            config.service.recordtempdata = logtemp
            picProgress.Visible = False
        End If

    End Sub

    Private Function movefilestousb(ByVal folder As String, ByVal usbpath As String) As Boolean

        ' Returns true is copy succeeds, else false

        Dim returnvalue As Boolean = True 'true = good

        ' Copies recursively, depth first: each subfolder is handled by a nested call before the
        ' files of this folder, and the first failure stops the rest and returns False.
        Dim directory = New IO.DirectoryInfo(folder)
        Dim subdirlist As IO.DirectoryInfo() = Nothing
        Dim folderexception As Exception

        Try
            ' A folder that cannot be listed, such as one that does not exist, makes the result
            ' False and skips both subfolders and files.
            subdirlist = directory.GetDirectories()
        Catch ex As Exception
            folderexception = ex
            returnvalue = False
        End Try

        If returnvalue = True Then
            Dim folderno As Integer
            Dim creatfolderexception As Exception

            For folderno = 0 To subdirlist.Count - 1

                If IO.Directory.Exists(usbpath & "\" & subdirlist(folderno).Name) = False Then
                    ' create it
                    Try
                        IO.Directory.CreateDirectory(usbpath & "\" & subdirlist(folderno).Name)

                    Catch ex As Exception
                        creatfolderexception = ex
                        returnvalue = False
                    End Try
                End If


                ' The recursive call mirrors the subfolder name beneath usbpath, so the tree is
                ' rebuilt under the timestamped target.
                returnvalue = movefilestousb(subdirlist(folderno).FullName, usbpath & "\" & subdirlist(folderno).Name)

                If returnvalue = False Then Exit For

            Next


        End If

        ' Now do files

        If returnvalue = True Then
            Dim filelist As IO.FileInfo() = directory.GetFiles
            Dim fileno As Integer
            Dim copyexception As Exception

            For fileno = 0 To filelist.Count - 1

                Try
                    ' Shows each file name in the progress box before copying it.
                    drawprogress(picProgress, PictureBoxWait, filelist(fileno).Name, "")
                    ' File.Copy without overwrite throws if the target file already exists, and
                    ' that ends the copy with False. A folder holding files but no subfolders is
                    ' made here.
                    IO.Directory.CreateDirectory(usbpath)
                    IO.File.Copy(filelist(fileno).FullName, usbpath & "\" & filelist(fileno).Name)
                Catch ex As Exception
                    copyexception = ex
                    returnvalue = False
                End Try

                If returnvalue = False Then Exit For

            Next


        End If

        ' True only when every subfolder and file was copied; a False result leaves any already
        ' copied files on the USB disk.
        Return returnvalue

    End Function


End Class
