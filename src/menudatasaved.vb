''' <summary>
''' Shows the saved results that match the current filter in a list that holds only a few rows at a
''' time, fetching one row from the results database whenever the selection moves past the top or
''' bottom edge. Load backs up the config record and the filter, narrows the filter for users
''' without the DATA right, builds the columns, sizes the visible row count from the font height and
''' fills the list; Closing puts the filter back for those users. Up/Down and soft keys B/C scroll,
''' A closes, and D opens an options dialog whose choice leads to viewing, exporting or clearing
''' results. icursor holds the position within the whole filtered set while the list selection holds
''' the position among the visible rows, and ignoreindexchange stops the selection handler from
''' recounting icursor while code moves the selection itself. Each database row is read into the
''' shared loadeditem before it is added to the list, and every query opens the database and closes
''' it again afterwards.
''' </summary>
Public Class MenuDataSaved

    ''' <summary>
    ''' Scratch result that each database read loads into; picboxSoftD_Click loads the selected row
    ''' into it, fully, just before showing MenuDataSavedResult.
    ''' </summary>
    Public Shared loadeditem As New optics.classresult

    ''' <summary>
    ''' Number of results that match the current filter, set by populatelist; it bounds icursor and
    ''' decides whether scrolling does anything at all.
    ''' </summary>
    Private _noofitems As Long
    ''' <summary>
    ''' Zero-based position of the selected result within the whole filtered set, not within the
    ''' visible rows; the status line shows it plus one.
    ''' </summary>
    Private icursor As Long
    ''' <summary>
    ''' Number of rows the list holds at once, chosen in Load from the font height; scrolling past
    ''' an edge removes one row and adds one, so the count stays the same.
    ''' </summary>
    Private maxnoofitemsshown As Byte
    ''' <summary>
    ''' Copy of config.record taken at load; after the options dialog, a difference from it triggers
    ''' a save and a fresh copy.
    ''' </summary>
    Private backuprecord As New classconfig.classrecord
    ''' <summary>
    ''' While True, listviewItems_SelectedIndexChanged skips its SQL recount, so code can change the
    ''' selection without icursor being reset.
    ''' </summary>
    Private ignoreindexchange As Boolean
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Filter as it stood on entry; Closing copies it back for users without the DATA right,
    ''' because Load replaces their filter.
    ''' </summary>
    Private backupfilteropts As New classconfig.classlogoptions.classfilteroptions
    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerIdleExit As New Timer
    Private WithEvents timerUpHeld As New Timer
    Private WithEvents timerDownHeld As New Timer
    Private WithEvents timerCheckRFID As New Timer
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag is cleared instead of firing a soft-key
    ''' action.
    ''' </summary>
    Public buttonheld As Boolean

    Const DBLQUOTE As String = Chr(34)

    Private Sub MenuDataSaved_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Long = 0
        Dim windowsavailablewidth As Integer
        Dim headertext As String
        Dim stdchfont As Drawing.Font
        Dim g As Graphics

        ' This graphics object is used only to measure stdfont below and is disposed once the row
        ' count is known.
        g = CreateGraphics()

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour

        'backup config, reload when done.
        config.record.copycontents(backuprecord)
        config.savedresultsopts.filter.copycontents(backupfilteropts)

        'check rights
        If (users.member(users.loggedin).rights And classusers.enumrights.DATA) = 0 Then
            If users.loggedinuser.returnApprovalLevel = classusers.enumapprovals.SUBMITTER Then
                config.savedresultsopts.filter = New classconfig.classlogoptions.classfilteroptions
                config.savedresultsopts.filter.order = backupfilteropts.order
                config.savedresultsopts.filter.user = users.member(users.loggedin).actualname
                config.savedresultsopts.filter.signedsubmitter = classconfig.classlogoptions.classfilteroptions.binaryoption.no
                config.savedresultsopts.filter.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.no
                config.savedresultsopts.filter.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.no
            Else
                config.savedresultsopts.filter = New classconfig.classlogoptions.classfilteroptions
                config.savedresultsopts.filter.order = backupfilteropts.order
                config.savedresultsopts.filter.signedsubmitter = classconfig.classlogoptions.classfilteroptions.binaryoption.no
                config.savedresultsopts.filter.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.no
                config.savedresultsopts.filter.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.no
            End If
        End If

        listviewItems.Items.Clear()
        listviewItems.Columns.Clear()

        ' Chinese and Japanese get wider columns and a different font face; setuptext, called
        ' further down, sets listviewItems.Font again, so the font that stays on the list is the
        ' one set there.
        If (lang.loaded.ToLower = "chinese") Or (lang.loaded.ToLower = "japanese") Then
            listviewItems.Columns.Add(lang.names(136), 75, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(89), 80, HorizontalAlignment.Center)
            listviewItems.Columns.Add(config.glp.sampleidcaption, 60, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(19), 50, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(17), 70, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(91), 70, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(92), 50, HorizontalAlignment.Center)
            stdchfont = New Drawing.Font(stdchinfontface, 12, FontStyle.Regular)
        Else
            listviewItems.Columns.Add(lang.names(136), 60, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(89), 62, HorizontalAlignment.Center)
            listviewItems.Columns.Add(config.glp.sampleidcaption, 60, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(19), 50, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(17), 60, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(91), 50, HorizontalAlignment.Center)
            listviewItems.Columns.Add(lang.names(92), 50, HorizontalAlignment.Center)
            stdchfont = New Drawing.Font(stdwestfontface, 12, FontStyle.Regular)
        End If
        listviewItems.Font = stdchfont

        ' Visible row count follows the height of stdfont: exactly 24 gives 10 rows, anything
        ' taller gives 9 and anything shorter gives 11.
        Dim textsize As SizeF = g.MeasureString("1234567890", stdfont)
        If textsize.Height = 24 Then
            maxnoofitemsshown = 10
        ElseIf textsize.Height > 24 Then
            maxnoofitemsshown = 9
        Else
            maxnoofitemsshown = 11
        End If
        g.Dispose()


        ' The last column takes whatever width the first seven leave, less 2. Western widths add
        ' up to 392, so on a 480-pixel-wide list it would be 480 - 392 - 2 = 86; the
        ' Chinese/Japanese widths add up to 455. Its title is lang.names(135) with the last
        ' character cut off.
        headertext = lang.names(135)
        headertext = headertext.Substring(0, headertext.Length - 1)
        windowsavailablewidth = 0
        For i = 0 To (listviewItems.Columns.Count - 1)
            windowsavailablewidth += listviewItems.Columns(CInt(i)).Width
        Next
        listviewItems.Columns.Add(headertext, listviewItems.Width - windowsavailablewidth - 2, HorizontalAlignment.Left)


        ' Colons are removed from every header, the sample id caption from config included.
        For i = 0 To (listviewItems.Columns.Count - 1)
            listviewItems.Columns(CInt(i)).Text = listviewItems.Columns(CInt(i)).Text.Replace(":", "")
        Next

        ' populatelist needs maxnoofitemsshown, so it has to run after the row count has been
        ' measured.
        populatelist()

        setuptext(True)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        'show blank header straightaway
        timerUpdateHeader.Enabled = True

        ' Starts the idle timeout; the timer's tick closes the form through picboxSoftA_Click.
        menus.setupIdleExit(timerIdleExit, 0)

        picExporting.BackColor = backgroundcolour
        picExporting.Visible = False

    End Sub

    Private Sub MenuDataSaved_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Timers are stopped first so that neither a header redraw nor an idle exit fires while
        ' the form is closing.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        ' The False form of DB_Open, used after every query in this form, closes the database
        ' connection.
        SQL.DB_Open(False, "", "")

        ' Undoes the narrowed filter that Load set for users without the DATA right, so the saved
        ' filter is the one they had on entry.
        If (users.member(users.loggedin).rights And classusers.enumrights.DATA) = 0 Then
            backupfilteropts.copycontents(config.savedresultsopts.filter)
        End If
    End Sub

    Private Sub uppressed()
        Dim currentid As Long = 0
        ' Static guard that stays set while a scroll step runs, so a second call during the
        ' database work is ignored.
        Static keypressalreadyactive As Boolean = False
        Dim returnvalue As String
        Dim wheretext As String = ""
        Dim opt As String

        opt = ""
        returnvalue = ""

        ' Held True for the whole step, so the selection changes below do not trigger a recount in
        ' the SelectedIndexChanged handler.
        ignoreindexchange = True

        If keypressalreadyactive = False Then
            'scroll up
            keypressalreadyactive = True

            If _noofitems > 0 Then
                ' selecteditem gives the index among visible rows; any index above 0 just moves
                ' the selection up one row, with no database access.
                currentid = selecteditem()
                If currentid > 0 Then
                    listviewItems.Items(CInt(currentid - 1)).Selected = True
                    listviewItems.Items(CInt(currentid)).Selected = False
                    icursor -= 1
                ElseIf currentid = 0 Then
                    'selected item not displayed in current list
                    If icursor > 0 Then
                        icursor -= 1
                        ' The bottom row is dropped so the list keeps its length once the new row
                        ' goes in at the top.
                        listviewItems.Items.RemoveAt(maxnoofitemsshown - 1)
                        ' Tag holds the database id. The code steps one id toward earlier rows in
                        ' display order and asks for the nearest matching id, which skips gaps.
                        ' Example, oldest first, filtered ids 42, 47, 50 with 50 at the top: the
                        ' query is i <= 49, and max(i) gives 47.
                        currentid = listviewItems.Items(0).Tag
                        If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            currentid -= 1
                        Else
                            currentid += 1
                        End If

                        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")

                        wheretext = loadeditem.wheretext(config.savedresultsopts.filter)
                        ' The filter clause is wrapped in brackets so that an OR inside it cannot
                        ' bind with the id bound added after it.
                        If wheretext <> "" Then wheretext = "(" & wheretext & ") and "
                        If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            wheretext &= "i <= " & currentid.ToString
                            SQL.Get_Text_Generic("max(i)", "results", wheretext, returnvalue)
                        Else
                            wheretext &= "i >= " & currentid.ToString
                            SQL.Get_Text_Generic("min(i)", "results", wheretext, returnvalue)
                        End If

                        currentid = Convert.ToInt64(returnvalue)

                        loadeditem.loadfromdatabase(currentid, False, False)
                        ' False inserts the row at the top of the list.
                        AddResultToListView(listviewItems, loadeditem, currentid, False)

                        SQL.DB_Open(False, "", "")

                        listviewItems.Items(0).Selected = True
                    End If
                Else
                    'no items found
                    If listviewItems.Items.Count > 0 Then
                        icursor = 0
                        listviewItems.Items(CInt(icursor)).Selected = True
                        ignoreindexchange = False
                        listviewItems_SelectedIndexChanged(listviewItems, EventArgs.Empty)
                    End If
                End If
                updatelabStatus()
            End If
            keypressalreadyactive = False
        End If
        ignoreindexchange = False
    End Sub

    Private Sub downpressed()
        Dim currentid As Long = 0
        Static keypressalreadyactive As Boolean = False
        Dim returnvalue As String
        Dim wheretext As String = ""
        Dim opt As String

        opt = ""
        returnvalue = ""

        ignoreindexchange = True

        ' downpressed follows uppressed step for step, with the edges swapped: it drops the top
        ' row, fetches the next id after the bottom row and adds the new row at the bottom.
        If keypressalreadyactive = False Then
            'scroll down
            keypressalreadyactive = True

            If _noofitems > 0 Then
                currentid = selecteditem()
                ' Rows below the bottom edge need a database fetch; any other selected row just
                ' moves down one.
                If currentid < (listviewItems.Items.Count - 1) And currentid >= 0 Then
                    listviewItems.Items(CInt(currentid)).Selected = False
                    listviewItems.Items(CInt(currentid + 1)).Selected = True
                    icursor += 1
                ElseIf currentid = (listviewItems.Items.Count - 1) Then
                    'selected item not displayed in current list
                    If icursor < _noofitems - 1 Then
                        icursor += 1
                        listviewItems.Items.RemoveAt(0)
                        currentid = listviewItems.Items(listviewItems.Items.Count - 1).Tag
                        If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            currentid += 1
                        Else
                            currentid -= 1
                        End If

                        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")

                        wheretext = loadeditem.wheretext(config.savedresultsopts.filter)
                        If wheretext <> "" Then wheretext = "(" & wheretext & ") and "
                        If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            wheretext &= "i >= " & currentid.ToString
                            SQL.Get_Text_Generic("min(i)", "results", wheretext, returnvalue)
                        Else
                            wheretext &= "i <= " & currentid.ToString
                            SQL.Get_Text_Generic("max(i)", "results", wheretext, returnvalue)
                        End If

                        currentid = Convert.ToInt64(returnvalue)

                        loadeditem.loadfromdatabase(currentid, False, False)
                        AddResultToListView(listviewItems, loadeditem, currentid, True)

                        SQL.DB_Open(False, "", "")

                        ' Selects the new bottom row, found by its index maxnoofitemsshown - 1.
                        listviewItems.Items(maxnoofitemsshown - 1).Selected = True
                    End If
                Else
                    'no items found/selected
                    If listviewItems.Items.Count > 0 Then
                        icursor = listviewItems.Items.Count - 1
                        listviewItems.Items(CInt(icursor)).Selected = True
                        ignoreindexchange = False
                        listviewItems_SelectedIndexChanged(listviewItems, EventArgs.Empty)
                    End If
                End If
                updatelabStatus()
            End If
            keypressalreadyactive = False
        End If
        ignoreindexchange = False
    End Sub

    Private Sub populatelist()
        Dim listid As Long = 0
        Dim returnvalue As String = ""
        Dim wheretext As String = ""
        Dim alreadyremoved As Boolean = False
        Dim numadded As Long = 0

        ignoreindexchange = True

        ' Refilling always starts from the first result in the current order, which is why icursor
        ' is reset and row 0 is selected at the end.
        icursor = 0
        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")

        _noofitems = loadeditem.count(config.savedresultsopts.filter, True)

        listviewItems.Items.Clear()
        ' Start bounds that let the first query find the extreme id: with oldest first, min(i)
        ' where i >= -1 gives the smallest matching id; with newest first, max(i) where i <=
        ' Int64.MaxValue gives the largest.
        If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
            listid = -1
        Else
            listid = Int64.MaxValue
        End If


        ' Each pass finds the next matching id past listid, adds that row at the bottom, then
        ' steps one past it. Example, oldest first, ids 3, 8, 9: -1 gives 3, then 4 gives 8, then
        ' 9 gives 9. The loop stops once every match is listed or the list is full.
        Do While numadded < _noofitems And numadded < maxnoofitemsshown
            wheretext = loadeditem.wheretext(config.savedresultsopts.filter)
            If wheretext <> "" Then wheretext = "(" & wheretext & ") and "
            If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                wheretext &= "i >= " & listid.ToString()
                SQL.Get_Text_Generic("min(i)", "results", wheretext, returnvalue)
            Else
                wheretext &= "i <= " & listid.ToString()
                SQL.Get_Text_Generic("max(i)", "results", wheretext, returnvalue)
            End If

            listid = Convert.ToInt64(returnvalue)

            loadeditem.loadfromdatabase(listid, False, True)
            AddResultToListView(listviewItems, loadeditem, listid, True)
            numadded += 1

            If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                listid += 1
            Else
                listid -= 1
            End If
        Loop

        SQL.DB_Open(False, "", "")

        ' Row 0 is selected while the guard is still on, so icursor stays at the 0 set above.
        If listviewItems.Items.Count > 0 Then listviewItems.Items(0).Selected = True
        updatelabStatus()
        ignoreindexchange = False
    End Sub

    ''' <summary>
    ''' Sets fonts and the title; the init argument is not read.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        labTitle.Font = stdfont
        labTitle.Text = lang.names(13)
        listviewItems.Font = stdsmallfontnotbold

        labStatus.Font = stdsmallfontnotbold

    End Sub

    ''' <summary>
    ''' Hardware keys stand in for the four soft buttons: KeyDown only shows the pressed colour
    ''' through the MouseDown handlers, and the action runs on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up
                e.Handled = True
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down
                e.Handled = True
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Return
                e.Handled = True
                picboxSoftD_MouseDown(sender, Nothing)
            ' Other navigation keys are marked handled without any action, so movement through the
            ' list only ever goes through the up and down handlers, which page rows in from the
            ' database.
            Case Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                e.Handled = True
            Case Else
                Exit Sub
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Dummy left-click arguments for calling the MouseUp handlers from the keyboard.
        Dim mouseclick As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' A held button leaves buttonheld set, so its release clears the flag rather than firing
        ' the action again.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mouseclick)
                Case Keys.F2, Keys.Up
                    e.Handled = True
                    picboxSoftB_MouseUp(sender, mouseclick)
                Case Keys.F3, Keys.Down
                    e.Handled = True
                    picboxSoftC_MouseUp(sender, mouseclick)
                Case Keys.F4, Keys.Return
                    e.Handled = True
                    picboxSoftD_MouseUp(sender, mouseclick)
                Case Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                    e.Handled = True
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Setting DialogResult closes this modal form.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        uppressed()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        downpressed()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim itemtoview As Integer = -1
        Dim directory As String
        Dim exportfilename As String
        Dim exportedok As Boolean = True

        ' Timers are stopped while the options dialog is open, so neither a header redraw nor an
        ' idle exit fires behind it.
        timerUpdateHeader.Enabled = False
        timerCheckRFID.Enabled = False
        timerIdleExit.Enabled = False

        ' Viewing is offered only when a row is selected.
        MenuDataSavedOptions.allowviewevent = (listviewItems.Items.Count > 0) And (selecteditem() >= 0)

        MenuDataSavedOptions.ShowDialog()

        menus.action = classmenu.menuaction.none
        timerUpdateHeader.Enabled = True

        ' The record is saved only if the dialog changed it, and the backup is refreshed so later
        ' comparisons start from the saved state.
        If config.record.different(backuprecord) Then
            config.record.save()
            config.record.copycontents(backuprecord)
        End If
        timerCheckRFID.Enabled = True

        If menus.quittomeasurementdisplay Then
            DialogResult = DialogResult.OK
        Else
            Refresh()

            If MenuDataSavedOptions.viewevent Then
                ' Loads the selected row by its Tag id, with the second argument True here, unlike
                ' the list fills.
                itemtoview = listviewItems.Items(selecteditem()).Tag
                loadeditem.loadfromdatabase(itemtoview, True, False)
                MenuDataSavedResult.ShowDialog()
            End If

            ' Refills after viewing only when a filter is active, or whenever the options dialog
            ' asked for a refill.
            If MenuDataSavedOptions.repopulatelist Or (MenuDataSavedOptions.viewevent And config.savedresultsopts.filter.isfiltered) Then
                populatelist()
            End If

            Refresh()

            If MenuDataSavedOptions.exportdata Then
                ' File name is the serial number, then a timestamp in yyMMdd_HHmmss form, then
                ' _savedresults; the extension is added once the format is known.
                exportfilename = instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_savedresults"
                directory = ""
                ' Destination 1 writes to a year\month folder in device memory; any other value
                ' needs exactly one USB disk, whose name becomes the root of the path.
                If config.savedresultsopts.destination = 1 Then
                    'phone memory
                    directory = ("\SDMemory\ADP400\User\Exported\" & Now.Year.ToString("0000") & "\" & Now.Month.ToString("00") & "\")
                Else
                    If usbdisk.noofusbdisks(True) = 1 Then
                        If usbdisk.singleusbdiskname(directory) Then
                            directory = directory & "\" & instrument.serialno & "\Exported\" & Now.Year.ToString("0000") & "\" & _
                                Now.Month.ToString("00") & "\"
                        Else        'failed to get directory name
                            exportedok = False
                        End If
                    Else        'should only export to memory stick if one is connected
                        exportedok = False  'not really necessary but included to show exported failed
                        If usbdisk.noofusbdisks(True) = 0 Then
                            'no memory sticks available
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
                        Else
                            'more than one memory stick
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
                        End If
                    End If
                End If
                ' Format 1 gives a PDF; any other value gives a CSV.
                If exportedok Then
                    'export to pdf
                    If config.savedresultsopts.format = 1 Then
                        exportfilename &= ".pdf"
                        exportedok = pdfoutput.outputsavedresultlist(exportfilename, directory, picExporting, PictureBoxWait, config.savedresultsopts.filter)
                    Else
                        exportfilename &= ".csv"
                        exportedok = result.exporttocsv(picExporting, PictureBoxWait, exportfilename, directory, config.savedresultsopts.filter)
                    End If
                End If

                ' An MD5 of the written file is computed and, if that works, recorded in the
                ' system log with the file name.
                If exportedok Then
                    Dim md5hash(15) As Byte
                    If Md5HashCalcAndWriteFile(directory & exportfilename, md5hash) Then
                        syslog.add(classsyslog.types.exporteddata, "System Log exported (File " & exportfilename & ", MD5 " & Md5HashFormat(md5hash) & ")")
                    End If
                End If

                ' Results are marked as exported only after the file and its hash are done, and
                ' lastexported is updated only if every step succeeded; the list is refilled
                ' either way.
                If exportedok Then
                    exportedok = result.markasexported(picExporting, PictureBoxWait, config.savedresultsopts.filter)
                End If

                populatelist()

                If exportedok Then
                    config.savedresultsopts.lastexported = Now
                    config.savedresultsopts.save(True)
                End If
            ElseIf MenuDataSavedOptions.cleardata Then
                Dim title As String

                'if successful then reload list
                If result.clearfiltered(picExporting, PictureBoxWait, config.savedresultsopts.filter) Then
                    title = lang.dialogs(611)
                    If config.savedresultsopts.filter.isfiltered = True Then
                        title = lang.dialogs(612)
                    End If
                    msgpopup.showdialog(lang.dialogs(9), title, lang.keyrefsmuli(1, 0, 0, 0), 5, False, False, False, False, False, False, False)
                    populatelist()
                End If
            End If
        End If


        ' The idle timer, stopped at the start of this handler, is restarted only when the form
        ' stays open; otherwise the form closes.
        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            Refresh()
            menus.kickIdleExit(timerIdleExit)
        Else
            picboxSoftA_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Each soft button follows the same pattern: MouseDown restarts the idle timer and shows the
    ''' pressed colour, and MouseUp restores the colour and runs the matching Click action.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button captions come from lang.keyrefs, so they follow the loaded language.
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

    Private Sub picboxSoftB_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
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

    Private Sub picboxSoftC_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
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

    Private Sub picboxSoftD_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(34), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Each tick redraws the header into headerbitmap and assigns it to the picture box again.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuDataSaved_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Clears to the form colour and then draws the menu frame.
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    Private Sub AddResultToListView(ByRef listviewobject As ListView, ByRef result As optics.classresult, ByVal i As Long, ByVal addtobottom As Boolean)
        ' Nine slots, 0 to 8, which tostringarray fills.
        Dim columntext(8) As String
        Dim lvitem As ListViewItem

        result.tostringarray(columntext)
        lvitem = New ListViewItem(columntext)
        ' The database id is stored in Tag; the scrolling, viewing and recount code all read it
        ' back from there.
        lvitem.Tag = i

        If addtobottom Then
            listviewobject.Items.Add(lvitem)
        Else
            listviewobject.Items.Insert(0, lvitem)
        End If
    End Sub

    Private Sub updatelabStatus()
        If _noofitems > 0 Then
            ' Status shows the one-based position out of the total: icursor 4 with 120 matches
            ' puts 5 and 120 into the lang.dialogs(206) format.
            labStatus.Text = lang.dialogs(202) & String.Format(lang.dialogs(206).ToString, icursor + 1, _noofitems)
        Else
            labStatus.Text = lang.dialogs(202) & lang.dialogs(203)
        End If
        If config.savedresultsopts.filter.isfiltered = True Then labStatus.Text &= " (filtered)"
        labStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the index of the first selected visible row, or -1 if the list is empty or nothing
    ''' is selected.
    ''' </summary>
    Private Function selecteditem() As Integer
        Dim currentlistindex As Integer = 0

        If listviewItems.Items.Count = 0 Then Return (-1)
        ' The scan stops at the last row even if it is not selected, so the check below is what
        ' tells a selected last row apart from no selection: with 3 rows and none selected, the
        ' index ends at 2, which is unselected, giving -1.
        Do Until listviewItems.Items(currentlistindex).Selected Or currentlistindex >= (listviewItems.Items.Count - 1)
            currentlistindex += 1
        Loop
        If (listviewItems.Items(currentlistindex).Selected = False) Then currentlistindex = -1

        Return (currentlistindex)
    End Function

    Private Sub updateprogress(ByRef picprogress As PictureBox, ByVal current As Long, ByVal total As Long)
        ' With current at -1 or less, the plain lang.names(130) text is shown; otherwise the
        ' one-based current item out of total.
        Dim progresstext As String = lang.names(130)

        If current > -1 Then
            progresstext = lang.names(231) & (current + 1).ToString & lang.names(88) & total.ToString
        End If

        drawprogress(picprogress, PictureBoxWait, progresstext, "")

    End Sub

    Private Sub listviewItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listviewItems.SelectedIndexChanged
        Dim itemstep As Long
        Dim itemid As Long
        Dim index As Integer
        Dim wheretext As String

        ' The idle timer is paused while the recount queries run and restarted on both exits.
        timerIdleExit.Enabled = False

        If ignoreindexchange = False Then
            index = selecteditem()
            If index = -1 Then
                'no entry found
                menus.kickIdleExit(timerIdleExit)
                Exit Sub
            End If
            itemid = listviewItems.Items(index).Tag
            wheretext = ""
            ' A new connection is opened only if the results database is not already the open one;
            ' in both cases it is closed afterwards.
            If Not (SQL.SQL_Database_Filename = "\SDMemory\ADP400\Databases\results.sdf" And SQL.SQL_Connection.State = ConnectionState.Open) Then
                SQL.DB_Open(False, "", "")
                SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")
            End If
            wheretext = loadeditem.wheretext(config.savedresultsopts.filter)
            If wheretext <> "" Then wheretext = "(" & wheretext & ") and "
            ' icursor is the number of filtered rows that come before the selected id in the
            ' current order. Example, oldest first, ids 3, 8, 9 with 9 selected: three ids are
            ' below 9 but only 3 and 8 match, so the count is 2 and the status shows 3.
            If config.savedresultsopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                wheretext &= "i < " & itemid.ToString()
                itemstep = SQL.Count("results", "i", wheretext)
            Else
                wheretext &= "i > " & itemid.ToString()
                itemstep = SQL.Count("results", "i", wheretext)
            End If
            SQL.DB_Open(False, "", "")
            icursor = itemstep
            updatelabStatus()
        End If
        menus.kickIdleExit(timerIdleExit)
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' Lets the menu system carry out its idle action, then closes this form.
        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
