' Shows the system log as a page of rows in a list view, reading one record at a time from the
' syslog database under the current filter and sort order. populatelist counts the filtered
' records and fills the first page; uppressed and downpressed then move the selection and, at a
' page edge, drop one row and fetch the neighbouring record by its i value, so the page keeps its
' size. Each row's Tag packs the record's i, its comment and its exported flag, and the tag_
' functions read these back. icursor holds the selected row's position in the whole filtered set
' for the status line. The arrow handlers set it directly; otherwise, when ignoreindexchange is
' False, a selection change recounts it from the database. The D soft key opens an options dialog
' whose choice leads to viewing one event, exporting to PDF or CSV with an MD5 log entry, or
' clearing entries, each followed by a reload.
Imports System.ComponentModel

Public Class MenuDataSyslog

    'number of items at the selected filter
    Private _noofitems As Long
    ''' <summary>
    ''' Zero-based position of the selected row among all filtered records, not within the page;
    ''' updatelabStatus shows icursor + 1 against _noofitems.
    ''' </summary>
    Private icursor As Long 'using noofitems - selected index shouldn't be used as it reflects tha maximum number selected of those that can be shown

    'the max no. of items that can be view at once
    Private maxnoofitemsshown As Byte
    Private loadeditem As New classsyslog
    Private backuprecord As New classconfig.classrecord
    ''' <summary>
    ''' True while code changes the selection itself, so listviewItems_SelectedIndexChanged skips
    ''' its database recount and icursor keeps the value that code set.
    ''' </summary>
    Private ignoreindexchange As Boolean

    'used to store screen image when doing screen transition
    Private headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' timerUpdateHeader redraws the header and timerIdleExit closes the menu after inactivity;
    ''' both are stopped when the form closes.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerIdleExit As New Timer
    Private WithEvents timerUpHeld As New Timer
    Private WithEvents timerDownHeld As New Timer
    Private WithEvents timerCheckRFID As New Timer


    ''' <summary>
    ''' global bytes used to indicate whether increment or decrement buttons are held down
    ''' </summary>
    ''' <remarks></remarks>
    Public buttonheld As Boolean 'when button held down for more than the timers interval.

    Private Const DBLQUOTE As String = """"

    ''' <summary>
    ''' Builds the columns for the current language, sizes the page from the font, loads the first
    ''' page, then starts the header timer and the idle exit.
    ''' </summary>
    Private Sub MenuDataSyslog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim textheight As SizeF
        Dim newfont As Font
        Dim ipic As Long = 0
        Dim g As Drawing.Graphics
        g = Me.CreateGraphics

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        'populate listbox
        listviewItems.Items.Clear()
        listviewItems.Columns.Clear()
        ' Chinese and Japanese get the CJK font face and wider fixed columns (75+80+80+80 = 315
        ' pixels) than other languages (60+65+60+80 = 265).
        If lang.loaded.ToLower = "chinese" Or lang.loaded.ToLower = "japanese" Then
            newfont = New Font(stdchinfontface, 12, FontStyle.Regular)
            ' Trim strips both the ASCII colon and the full-width colon from the ends of the label
            ' text.
            listviewItems.Columns.Add(lang.names(136).Trim(CChar(":"), CChar("：")), 75, HorizontalAlignment.Center) 'type
            listviewItems.Columns.Add(lang.names(89).Trim(CChar(":"), CChar("：")), 80, HorizontalAlignment.Center) 'date
            listviewItems.Columns.Add(lang.names(199), 80, HorizontalAlignment.Center) 'time
            listviewItems.Columns.Add(lang.names(200), 80, HorizontalAlignment.Center) 'user
        Else
            newfont = New Font(stdwestfontface, 12, FontStyle.Regular)
            listviewItems.Columns.Add(lang.names(136).Trim(CChar(":"), CChar("：")), 60, HorizontalAlignment.Center) 'type
            listviewItems.Columns.Add(lang.names(89).Trim(CChar(":"), CChar("：")), 65, HorizontalAlignment.Center) 'date
            listviewItems.Columns.Add(lang.names(199), 60, HorizontalAlignment.Center) 'time
            listviewItems.Columns.Add(lang.names(200), 80, HorizontalAlignment.Center) 'user
        End If
        listviewItems.Font = newfont

        'find the no. of results that can appear on each page.
        textheight = g.MeasureString("1234567890", stdfont)
        If textheight.Height = 24 Then 'ypj
            maxnoofitemsshown = 10
        ElseIf textheight.Height > 24 Then 'wj
            maxnoofitemsshown = 9
        Else
            maxnoofitemsshown = 11
        End If

        g.Dispose()
        Dim w As Integer = 0

        ' Sums the four fixed widths so the last column takes the remaining space; for a 400-pixel
        ' list with western widths it gets 400 - 265 - 2 = 133.
        For ipic = 0 To listviewItems.Columns.Count - 1
            w = w + listviewItems.Columns(CInt(ipic)).Width
        Next ipic
        listviewItems.Columns.Add(lang.names(201), Me.listviewItems.Width - w - 2, HorizontalAlignment.Left) 'comment
        ' Replace removes ASCII colons anywhere in each header, including the last column just
        ' added, but leaves full-width colons.
        For ipic = 0 To listviewItems.Columns.Count - 1
            listviewItems.Columns(CInt(ipic)).Text = listviewItems.Columns(CInt(ipic)).Text.Replace(":", "")
        Next ipic

        ' Must run after maxnoofitemsshown is set, because populatelist uses it as the page
        ' length.
        populatelist()

        ' Called after the columns are built; it sets the list font again, so the
        ' language-specific font chosen above is replaced.
        setuptext(True)
        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        ' Arms the idle timer; the key and button handlers call kickIdleExit to restart it on each
        ' input.
        menus.setupIdleExit(timerIdleExit, 0)

        picExporting.BackColor = backgroundcolour
        picExporting.Visible = False
    End Sub

    ''' <summary>
    ''' Stops both timers so no tick reaches the closing form, and closes the database connection.
    ''' </summary>
    Private Sub MenuDataSyslog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' Moves the selection up one row, or scrolls the page up by one record when the top row is
    ''' already selected; the Static flag keeps a second call from running while one is still in
    ''' progress.
    ''' </summary>
    Private Sub uppressed()
        Static processing As Boolean = False

        Dim itopwhere As Long = 0
        Dim whereclause As String
        Dim reply As String


        reply = ""
        whereclause = ""

        ignoreindexchange = True 'don't let the selected index changed event fire as it will process data twice

        If Not processing Then
            processing = True
            If _noofitems > 0 Then
                itopwhere = selecteditem()

                ' The selected row is below the top of the page, so only the selection moves and
                ' icursor drops by one, with no database access.
                If itopwhere > 0 Then
                    'stop maxnoofitemsshow grid form reaching top of visible items select.
                    listviewItems.Items(CInt(itopwhere - 1)).Selected = True
                    listviewItems.Items(CInt(itopwhere)).Selected = False
                    icursor = icursor - 1
                ElseIf itopwhere = 0 Then
                    ' At the top row with earlier records left, the page scrolls: its bottom row
                    ' is removed and the previous record is inserted at the top.
                    If icursor > 0 Then

                        icursor = icursor - 1
                        'remove bottom to stop too many items been added to list
                        listviewItems.Items.RemoveAt(maxnoofitemsshown - 1)
                        itopwhere = tag_i(listviewItems.Items(0).Tag)
                        ' Steps one past the top row's i toward the earlier rows in display order;
                        ' with oldest first and a top i of 40, the search starts at 39.
                        If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            itopwhere = itopwhere - 1  'to get the result immediately before the topvisible record
                        Else
                            itopwhere = itopwhere + 1  'to get the result immediately before the topvisible record
                        End If
                        Call DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "DB_PASSWORD_PLACEHOLDER")
                        If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            ' The nearest matching record at or beyond the start value is taken,
                            ' so ids the filter rejects are passed over: with 40 at the top and
                            ' only 35 matching below it, max(i) where i <= 39 returns 35.
                            whereclause = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i <= " & itopwhere.ToString
                            Call Get_Text_Generic("max(i)", "syslog", whereclause, reply)  'to get the result immediately before the topvisible record
                        Else
                            whereclause = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i >= " & itopwhere.ToString
                            Call Get_Text_Generic("min(i)", "syslog", whereclause, reply)  'to get the result immediately before the topvisible record
                        End If
                        ' reply holds the single aggregate value as text; converted, it becomes
                        ' the key for fetching the whole record.
                        itopwhere = Convert.ToInt64(reply)

                        Call Get_Text_Generic("datetime,exported,type,username,text,comment", "syslog", "i=" & itopwhere.ToString, reply)
                        Call DB_Open(False, "", "")

                        'add item to the top
                        Dim fields() As String = reply.Split(CChar(Chr(9)))
                        Dim thisdate As Date = CDate(fields(0))
                        ' The row shows the date in the configured format, the time, the type
                        ' text, the user and the text; the comment and exported flag are kept only
                        ' in the Tag.
                        Dim strings() As String = {thisdate.ToString(config.datetime.currentdateformat), thisdate.ToString("HH:mm:ss"), syslog.typetext(CInt(fields(2)), True), fields(3), fields(4)}
                        Dim thisitem As New ListViewItem(strings)
                        thisitem.Tag = tag_create(itopwhere, fields(5), CByte(fields(1)))
                        listviewItems.Items.Insert(0, thisitem)
                        listviewItems.Items(0).Selected = True
                    End If
                Else
                    'less than no. of items per page reached.
                    If listviewItems.Items.Count > 0 Then
                        ' No row is selected (selecteditem returned -1), so the first row is
                        ' selected and the position is recounted for it.
                        icursor = 0
                        'select the first item
                        listviewItems.Items(CInt(icursor)).Selected = True
                        ' The flag is cleared first so that the direct handler call runs the
                        ' database recount that was blocked at the start of this method.
                        ignoreindexchange = False
                        listviewItems_SelectedIndexChanged(listviewItems, EventArgs.Empty)
                    End If
                End If
                ' Runs after every branch so the status line matches the new icursor.
                updatelabStatus()
            End If
            processing = False
        End If

        ignoreindexchange = False
    End Sub

    ''' <summary>
    ''' Mirror of uppressed: moves the selection down one row, or at the bottom row scrolls the page
    ''' by dropping the top row and appending the next record.
    ''' </summary>
    Private Sub downpressed()
        Static processing As Boolean = False

        'indexes for the first and last visible line & indexes used to access individual records.
        Dim ibottomwhere As Long = 0
        Dim whereclause As String
        Dim reply As String


        reply = ""
        whereclause = ""

        ignoreindexchange = True   'don't let the selected index changed event fire as it will process data twice

        If Not processing Then
            processing = True
            If _noofitems > 0 Then
                ibottomwhere = selecteditem()

                'check for bottom value listviewItems.Items.Count - 1 : this is more efficent then checking for equality
                If ibottomwhere < (listviewItems.Items.Count - 1) And ibottomwhere >= 0 Then
                    listviewItems.Items(CInt(ibottomwhere)).Selected = False
                    listviewItems.Items(CInt(ibottomwhere + 1)).Selected = True ' will cause a listviewItems_SelectedIndexChanged event to occur
                    icursor = icursor + 1
                ElseIf ibottomwhere = (listviewItems.Items.Count - 1) Then
                    'if bottom of page then add item to legend
                    'record no. of the last item of the page
                    If icursor < (_noofitems - 1) Then
                        icursor = icursor + 1

                        'remove the top item to stop the list getting bigger.
                        listviewItems.Items.RemoveAt(0)

                        'get the last available date for a series
                        ibottomwhere = tag_i(listviewItems.Items(listviewItems.Items.Count - 1).Tag)

                        'select the next record down
                        If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            ibottomwhere = ibottomwhere + 1 'to get the result immediately after the last visible record
                        Else
                            ibottomwhere = ibottomwhere - 1 'to get the result immediately after the last visible record
                        End If

                        'open the database
                        Call DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "DB_PASSWORD_PLACEHOLDER")

                        'run the query to get the next data point in the day
                        If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            whereclause = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i >= " & ibottomwhere.ToString   'records later  than the last displayed record
                            Call Get_Text_Generic("min(i)", "syslog", whereclause, reply)
                        Else
                            whereclause = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i <= " & ibottomwhere.ToString   'records later  than the last displayed record
                            Call Get_Text_Generic("max(i)", "syslog", whereclause, reply)
                        End If
                        ibottomwhere = Convert.ToInt64(reply)

                        Call Get_Text_Generic("datetime,exported,type,username,text,comment", "syslog", "i=" & ibottomwhere.ToString, reply)
                        Call DB_Open(False, "", "")

                        Dim fields() As String = reply.Split(CChar(Chr(9)))

                        Dim thisdate As Date = CDate(fields(0))
                        Dim strings() As String = {thisdate.ToString(config.datetime.currentdateformat), thisdate.ToString("HH:mm:ss"), syslog.typetext(CInt(fields(2)), True), fields(3), fields(4)}

                        Dim thisitem As New ListViewItem(strings)
                        thisitem.Tag = tag_create(ibottomwhere, fields(5), CByte(fields(1)))

                        'add to the end of the listview
                        listviewItems.Items.Add(thisitem)

                        ' One row was removed and one added, so on a full page index
                        ' maxnoofitemsshown - 1 is the appended row.
                        listviewItems.Items(maxnoofitemsshown - 1).Selected = True
                    End If
                Else
                    'less than no. of items per page reached.
                    If listviewItems.Items.Count > 0 Then
                        ' No row was selected, so the last row is selected and the direct handler
                        ' call below recounts icursor for it.
                        icursor = listviewItems.Items.Count - 1
                        listviewItems.Items(CInt(icursor)).Selected = True
                        ignoreindexchange = False
                        listviewItems_SelectedIndexChanged(listviewItems, EventArgs.Empty)
                    End If
                End If

                updatelabStatus()
            End If
            processing = False
        End If

        ignoreindexchange = False
    End Sub

    ''' <summary>
    ''' Reloads the first page from scratch: it recounts the filtered records, then walks the ids
    ''' from the start in the chosen order, fetching one record per query until the page is full or
    ''' the count is reached.
    ''' </summary>
    Private Sub populatelist()
        Dim parameter As Long = 0
        Dim reply As String = ""
        Dim sql As String = ""
        Dim eof As Boolean = False
        Dim noofitemsshown As Long = 0

        ' Suppresses recounts while rows are added and the first row is selected; icursor is reset
        ' to 0 to match that first row.
        ignoreindexchange = True
        icursor = 0  'start off with the top item selected

        DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "DB_PASSWORD_PLACEHOLDER")

        ' Counted with the same filter the queries below use, and this count bounds how many rows
        ' the loop fetches.
        _noofitems = syslog.count(config.syslogopts.filter, True)

        listviewItems.Items.Clear()

        'generate the first sql where parameter
        If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
            parameter = -1
        Else
            parameter = Long.MaxValue
        End If

        ' Example with oldest first and matching ids 3, 7 and 12: the queries start at -1, 4 and 8
        ' and return 3, 7 and 12.
        While noofitemsshown < _noofitems And noofitemsshown < maxnoofitemsshown
            If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                sql = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i >= " & parameter.ToString   'records later  than the last displayed record
                Call Get_Text_Generic("min(i)", "syslog", sql, reply)
            Else
                sql = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i <= " & parameter.ToString   'records later  than the last displayed record
                Call Get_Text_Generic("max(i)", "syslog", sql, reply)
            End If
            parameter = Convert.ToInt64(reply)

            Call Get_Text_Generic("datetime,exported,type,username,text,comment", "syslog", "i=" & parameter.ToString, reply)


            Dim fields() As String = reply.Split(CChar(Chr(9)))
            Dim i0 As Date = CDate(fields(0))
            Dim strings() As String = {i0.ToString(config.datetime.currentdateformat), i0.ToString("HH:mm:ss"), syslog.typetext(CInt(fields(2)), True), fields(3), fields(4)}
            Dim thisitem As New ListViewItem(strings)
            thisitem.Tag = tag_create(parameter, fields(5), CByte(fields(1)))
            listviewItems.Items.Add(thisitem)

            'increment the no. of items shown.
            noofitemsshown = noofitemsshown + 1

            'increment or decrement the parameter
            If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                parameter = parameter + 1
            Else
                parameter = parameter - 1
            End If
        End While
        DB_Open(False, "", "")

        ' The selection is set while ignoreindexchange is still True, so no recount runs; icursor
        ' is already 0 for this row.
        If listviewItems.Items.Count > 0 Then
            'reset the index of the list view to point at the first item.
            listviewItems.Items(0).Selected = True
        End If
        updatelabStatus()
        ignoreindexchange = False
    End Sub

    ''' <summary>
    ''' Applies the title text and the standard fonts to the title, the list and the status label.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        labTitle.Font = stdfont
        labTitle.Text = lang.names(196) 'title

        listviewItems.Font = stdsmallfontnotbold
        labStatus.Font = stdsmallfontnotbold
    End Sub

#Region "key presses"
    ''' <summary>
    ''' Maps hardware keys onto the four soft buttons: key-down only shows the pressed colour
    ''' through MouseDown, and the action happens on key-up.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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
            Case Keys.F4, Keys.Enter
                e.Handled = True
                picboxSoftD_MouseDown(sender, Nothing)
            ' Navigation keys the list could act on itself are marked handled, so only the paging
            ' code moves the selection.
            Case Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Fires the matching button's MouseUp, and so its click action, with a left-button event;
    ''' while buttonheld is True the key-up only clears the flag, so a held key does not act again
    ''' on release.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim evtargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, evtargs)
                Case Keys.F2, Keys.Up
                    e.Handled = True
                    picboxSoftB_MouseUp(sender, evtargs)
                Case Keys.F3, Keys.Down
                    e.Handled = True
                    picboxSoftC_MouseUp(sender, evtargs)
                Case Keys.F4, Keys.Enter
                    e.Handled = True
                    picboxSoftD_MouseUp(sender, evtargs)
                Case Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                    e.Handled = True
            End Select
        Else
            buttonheld = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Closes this dialog with OK; the idle exit and a request to return to the measurement display
    ''' also close the form through this method.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        uppressed()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        downpressed()
    End Sub

    ''' <summary>
    ''' Runs the options dialog, then carries out its choice: view one event, export, or clear. The
    ''' timers are paused while dialogs are open so the header redraw and the idle exit do not fire
    ''' behind them.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim processfile As Boolean = True
        Dim indexselectedresult As Integer = -1

        'pause timers
        timerUpdateHeader.Enabled = False
        timerCheckRFID.Enabled = False
        timerIdleExit.Enabled = False

        ' View event is offered only when a row is selected, so the selecteditem() lookups below
        ' have a row to read.
        MenuDataSyslogOptions.allowviewevent = listviewItems.Items.Count > 0 And selecteditem() >= 0
        MenuDataSyslogOptions.ShowDialog()
        menus.action = classmenu.menuaction.none

        'restart timer
        timerUpdateHeader.Enabled = True

        ' Saves the config record only when it differs from backuprecord, then copies it so the
        ' next comparison starts from the saved state.
        If config.record.different(backuprecord) Then
            config.record.save()
            config.record.copycontents(backuprecord)
        End If

        timerCheckRFID.Enabled = True

        If menus.quittomeasurementdisplay Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' Passes the selected row's shown texts, plus the comment and exported flag from its
            ' Tag, to the event dialog.
            If MenuDataSyslogOptions.viewevent Then
                indexselectedresult = selecteditem()
                MenuDataSyslogEvent.eventi = tag_i(listviewItems.Items(indexselectedresult).Tag)
                MenuDataSyslogEvent.eventdate = listviewItems.Items(indexselectedresult).SubItems(0).Text
                MenuDataSyslogEvent.eventtime = listviewItems.Items(indexselectedresult).SubItems(1).Text
                MenuDataSyslogEvent.eventtype = listviewItems.Items(indexselectedresult).SubItems(2).Text
                MenuDataSyslogEvent.eventuser = listviewItems.Items(indexselectedresult).SubItems(3).Text
                MenuDataSyslogEvent.eventtext = listviewItems.Items(indexselectedresult).SubItems(4).Text
                MenuDataSyslogEvent.eventcomment = tag_comment(listviewItems.Items(indexselectedresult).Tag)
                MenuDataSyslogEvent.eventexported = tag_exported(listviewItems.Items(indexselectedresult).Tag)
                MenuDataSyslogEvent.ShowDialog()
                ' Comments are shown only from the Tag, so a changed comment needs a reload of the
                ' page to appear.
                If MenuDataSyslogEvent.commentchanged Then
                    MenuDataSyslogOptions.repopulatelist = True
                End If
            End If
            If MenuDataSyslogOptions.repopulatelist Then
                Call populatelist()
            End If
            Me.Refresh()

            If MenuDataSyslogOptions.exportdata Then
                ' The name is the instrument serial number, then a two-digit year, month and day,
                ' then hour, minute and second, with the extension added once the format is known.
                Dim filename As String = instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_syslog"
                Dim foldername As String = ""
                ' Exports go to a year and month folder, either in user storage or, for a USB
                ' destination, under the serial number on the one attached disk.
                If config.syslogopts.destination = classconfig.classlogoptions.exportdest.user Then
                    foldername = "\SDMemory\ADP400\User\Exported\" & Now.Year.ToString("0000") & "\" & Now.Month.ToString("00") & "\"
                Else
                    ' Exactly one USB disk must be present; with none or with several, the export
                    ' is skipped and a message is shown for each case.
                    If usbdisk.noofusbdisks(True) = 1 Then
                        If usbdisk.singleusbdiskname(foldername) Then
                            foldername = foldername & "\" & instrument.serialno & "\Exported\" & Now.Year.ToString("0000") & "\" & Now.Month.ToString("00") & "\"
                        Else
                            processfile = False
                        End If
                    Else
                        processfile = False
                        If usbdisk.noofusbdisks(True) = 0 Then
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 2, False, False, False, False, False, False, False)
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 2, False, False, False, False, False, False, False)
                        End If
                    End If
                End If
                If processfile Then
                    'filename.
                    If config.syslogopts.format = classconfig.classlogoptions.enumformat.pdf Then
                        filename = filename & ".pdf"
                        processfile = pdfoutput.outputsyslog(filename, foldername, picExporting, PictureBoxWait, False, config.syslogopts.filter)
                    Else
                        filename = filename & ".csv"
                        processfile = syslog.exporttocsv(picExporting, PictureBoxWait, filename, foldername, False, config.syslogopts.filter)
                    End If

                    ' A failed PDF or CSV write leaves processfile False, so no hash is made and
                    ' lastexported is not updated.
                    If Not processfile Then
                        msgpopup.showdialog(lang.names(367), lang.dialogs(282), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 8, False, False, False, False, False, False, False)
                    End If
                End If

                ' if file sucessfully exported, calculate a Md5 check sum and write to file
                If processfile = True Then
                    ' Holds the 16-byte MD5 digest filled by Md5HashCalcAndWriteFile; the log
                    ' entry is added only when that call returns True.
                    Dim MD5ByteArray(0 To 15) As Byte
                    If Md5HashCalcAndWriteFile(foldername & filename, MD5ByteArray) Then
                        ' add info to the system log
                        syslog.add(classsyslog.types.systemevent, "System Log exported (File " & filename & ", MD5 " & Md5HashFormat(MD5ByteArray) & ")")
                    End If
                End If

                'repopulate - entries may have changed.
                Call populatelist()

                ' lastexported is stamped and saved only after a successful export.
                If processfile Then
                    config.syslogopts.lastexported = Now
                    config.syslogopts.save(True)
                End If
            ElseIf MenuDataSyslogOptions.cleardata Then
                ' Keeps the user's exported filter so it can be restored after clearing;
                ' clearfiltered runs with the temporarily changed filter.
                Dim exportedfilter As classconfig.classlogoptions.classfilteroptions.binaryoption = config.syslogopts.filter.exported
                'override filter so that all results are shown
                config.syslogopts.filter.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.yes

                processfile = syslog.clearfiltered(picExporting, PictureBoxWait, config.syslogopts.filter)

                'revert the filter back to filtered out
                config.syslogopts.filter.exported = exportedfilter

                'repopulate - entries may have changed.
                Call populatelist()
            End If
        End If

        ' Unless a return to the measurement display was requested, the form stays open and the
        ' idle timer paused at the start is restarted; otherwise the form closes.
        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            Me.Refresh()
            menus.kickIdleExit(timerIdleExit)
        Else
            picboxSoftA_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Shows only the pressed colour and restarts the idle timer; the action waits for MouseUp.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Restores the colour and runs the click, so both touch and keys act on release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Draws the soft key label from the language table onto the button.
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
        drawbutton(lang.keyrefs(34), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header into headerbitmap on each tick and shows it in the header picture box.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuDataSyslog_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        'clear the area around the frame and the frame again in case the controls have interfered with it.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    ''' <summary>
    ''' Adds a result as a row whose Tag is the plain i value, unlike the tab-packed Tags made by
    ''' tag_create, so tag_comment and tag_exported cannot read it.
    ''' </summary>
    Private Sub AddResultToListView(ByRef listviewobject As ListView, ByRef result As optics.classresult, ByVal i As Long, ByVal addtobottom As Boolean)
        Dim strings(0 To 8) As String
        result.tostringarray(strings)
        Dim thisitem As New ListViewItem(strings)
        thisitem.Tag = i
        If addtobottom Then
            listviewobject.Items.Add(thisitem)
        Else
            listviewobject.Items.Insert(0, thisitem)
        End If
    End Sub

    ''' <summary>
    ''' The status text is a prefix followed by either the position icursor + 1 and the total
    ''' _noofitems, placed by the format string, or the no-records text; " (filtered)" is appended
    ''' whenever a filter is active.
    ''' </summary>
    Private Sub updatelabStatus()
        If _noofitems > 0 Then
            labStatus.Text = lang.dialogs(202) & String.Format(lang.dialogs(206).ToString, icursor + 1, _noofitems)
        Else
            labStatus.Text = lang.dialogs(202) & lang.dialogs(203)
        End If
        If config.syslogopts.filter.isfiltered Then
            labStatus.Text = labStatus.Text & " (filtered)"
        End If
        labStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the index of the first selected row by scanning from the top, or -1 when the list is
    ''' empty or nothing is selected; with 3 rows and none selected, the scan stops at index 2,
    ''' finds it unselected and returns -1.
    ''' </summary>
    Private Function selecteditem() As Integer
        Dim isub As Integer = 0
        If listviewItems.Items.Count = 0 Then
            selecteditem = -1
        Else
            Do While (listviewItems.Items(isub).Selected = False) And isub < listviewItems.Items.Count - 1
                isub = isub + 1
            Loop
            If Not listviewItems.Items(isub).Selected Then
                isub = -1
            End If
            selecteditem = isub
        End If
    End Function

    ''' <summary>
    ''' Shows a generic text when current is -1 and otherwise a one-based count, so current 4 with
    ''' total 10 is shown as 5 against 10.
    ''' </summary>
    Private Sub updateprogress(ByRef picprogress As PictureBox, ByVal current As Long, ByVal total As Long)
        Dim txt As String = lang.names(130)
        If current > -1 Then
            txt = lang.names(231) & (current + 1).ToString & lang.names(88) & total.ToString
        End If
        drawprogress(picprogress, PictureBoxWait, txt, "")
    End Sub

    ''' <summary>
    ''' Packs the record key, comment and exported flag into one tab-separated string;
    ''' tag_create(57, "ok", 1) gives 57, ok and 1 separated by tabs, which tag_i, tag_comment and
    ''' tag_exported read back as fields 0, 1 and 2.
    ''' </summary>
    Private Function tag_create(ByVal i As Long, ByVal comment As String, ByVal exported As Byte) As String
        Return i.ToString & Chr(9) & comment & Chr(9) & exported
    End Function

    Private Function tag_i(ByVal tag As Object) As Long
        Dim s As String = CStr(tag)
        Dim fields() As String = s.Split(CChar(Chr(9)))
        Return CLng(fields(0))
    End Function

    Private Function tag_comment(ByVal tag As Object) As String
        Dim s As String = CStr(tag)
        Dim fields() As String = s.Split(CChar(Chr(9)))
        Return fields(1)
    End Function

    Private Function tag_exported(ByVal tag As Object) As Byte
        Dim s As String = CStr(tag)
        Dim fields() As String = s.Split(CChar(Chr(9)))
        Return CByte(fields(2))
    End Function

    ''' <summary>
    ''' Recounts icursor as the number of filtered records that come before the selected one in
    ''' display order, so a touch selection anywhere on the page keeps the status line right.
    ''' </summary>
    Private Sub listviewItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listviewItems.SelectedIndexChanged
        'user has selected an item using the touchscreen - no-need to update the selected row.
        If Not ignoreindexchange Then
            Dim newpos As Long
            menus.kickIdleExit(timerIdleExit)
            'get the last available date for a series
            Dim s As Integer = selecteditem()
            If s = -1 Then
                ' nothing was selected
                Exit Sub
            End If
            Dim size As Long = tag_i(listviewItems.Items(s).Tag)
            Dim whereclause As String = ""
            ' Reopens the syslog database if the shared connection points at another file or is
            ' not open.
            If SQL_Database_Filename <> "\SDMemory\ADP400\Databases\syslog.sdf" Or SQL_Connection.State <> ConnectionState.Open Then
                Call DB_Open(False, "", "")
                Call DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "DB_PASSWORD_PLACEHOLDER")
            End If
            ' With oldest first and matching ids 3, 7 and 12, selecting 12 counts the ids below
            ' 12, giving 2, which the status line shows as position 3.
            If config.syslogopts.filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                whereclause = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i < " & size.ToString
                newpos = Count("syslog", "i", whereclause)
            Else
                whereclause = "(" & syslog.wheretext(config.syslogopts.filter) & ")" & " and i > " & size.ToString
                newpos = Count("syslog", "i", whereclause)
            End If
            Call DB_Open(False, "", "")

            icursor = newpos
            updatelabStatus()
        End If
    End Sub

    ''' <summary>
    ''' After the idle period the menu action is set and the form closes through the same path as
    ''' the A soft key.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
