' Runs the reading-setup menu screen. On load it snapshots the reading configuration, builds the
' menu from a preset with one item removed, and sends key, soft-button and idle-timer events into
' menuactions. Item 0 changes the response setting. Items 1 and 2 open scalelisting and tclisting,
' which loop over the shared alist dialog to add entries (by hand, from a library database, a USB
' disk or the SD folder) and to delete, edit or export existing ones. enterscaleitem and
' entertcitem drive alphain and numin prompts to fill a record and report whether every step was
' completed. On quit, menuactions compares the configuration with the load-time snapshot, saves it
' only if it differs, and closes the form with Cancel.
Imports System.Drawing
Imports System.Drawing.Graphics
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Windows.Forms.DockStyle
Imports System.IO

''' <summary>
''' Keyboard, soft-button and timer events all end in menuactions, which reads and resets
''' menus.action. menus, alist, alphain, numin and msgpopup are shared objects that keep whatever
''' state the last dialog left, so the fields a prompt needs are set just before each showdialog
''' call.
''' </summary>
Public Class MenuSetupReading

    ''' <summary>
    ''' Passed to menus.presetmenu in the Load handler to build this screen's menu. The positions
    ''' that menuactions switches on depend on this preset after Load has removed one item.
    ''' </summary>
    Private presetmenuindex As Integer = 41
    ''' <summary>
    ''' Snapshot of config.read taken in Load. On quit it is compared with the live settings to
    ''' decide whether to save, and whether updatereadresponse must run.
    ''' </summary>
    Private backupread As New classconfig.classread

    ''' <summary>
    ''' Off-screen header image, 480 pixels wide and headerheight tall. screenchanged and
    ''' timerUpdateHeader_Tick redraw it, and the tick handler then assigns it to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics recorder, built with the form's ToString as evaluated during construction.
    ''' Keys are recorded in the KeyPress and KeyUp handlers, and the data is saved when the form
    ''' closes.
    ''' </summary>
    Private stats As New ADP400.stats.classStatsForm(ToString)

    ''' <summary>
    ''' Cached Graphics for drawing the menu outside Paint, used in menuactions and by the up/down
    ''' soft keys. Load replaces it and the Disposed handler releases it.
    ''' </summary>
    Dim g As Graphics = CreateGraphics()

    Public Sub New()

        ' Assigning the WithEvents field attaches timerIdleExit_Tick through its Handles clause,
        ' so the timer exists before InitializeComponent and is ready for setupIdleExit in Load.
        timerIdleExit = New Timer

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Idle-exit timer. It is configured by menus.setupIdleExit, restarted by kickIdleExit on every
    ''' key or soft-button press, and disabled while menuactions runs.
    ''' </summary>
    Private WithEvents timerIdleExit As Timer

    Private Sub MenuSetupReading_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Releases the Graphics made by the field initializer (or by a previous Load) before
        ' creating the replacement, so each showing holds only one.
        g.Dispose()
        g = CreateGraphics()   'a shown-again form has a new window

        ' Hands the four soft-key boxes, the title label and the header box to layoutstdobjection
        ' before anything is drawn.
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        'Set up menu for reading setup.
        config.read.copycontents(backupread)
        ' The copy into backupread just above must come before anything can alter config.read, so
        ' the quit path in menuactions can detect edits. The menu is then built from preset
        ' presetmenuindex.
        menus.presetmenu(presetmenuindex, labTitle, True)

        'Remove unwanted menu items.
        menus.item(1).copy(menus.item(2))
        ' Items 2 and 3 move down over item 1 and the count drops by one, so item 1 disappears.
        ' For example, a preset holding items [0,1,2,3] becomes [0,2,3]. After this, position 1 is
        ' the one menuactions maps to scalelisting and position 2 the one it maps to tclisting.
        menus.item(2).copy(menus.item(3))
        menus.count -= 1

        ' The title comes from the preset just loaded, so this must follow presetmenu.
        labTitle.Text = menus.title
        ' Fills item 0's value text from the current response before the first draw.
        menuupdate()

        ' Draws the header once straight away; the timer enabled next keeps it refreshed.
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        ' Arms idle-exit handling. The timer's Tick later goes through actionIdleExit and then
        ' menuactions.
        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Shows the current response as item 0's value, using lang.values indexed by response plus
    ''' Asc("a"), which is 97. Response 0 shows lang.values(97) and response 2 shows
    ''' lang.values(99). Called after Load and after every non-quit action, so the text follows
    ''' changes made by autolist or togglesetting.
    ''' </summary>
    Public Sub menuupdate()

        menus.item(0).value = lang.values(config.read.response + Asc("a"))

    End Sub

    ''' <summary>
    ''' Processes whatever menus.action holds after a key, soft button or idle tick. Both timers are
    ''' stopped while dialogs may run, and the menu is snapshotted. Per-item actions run only for
    ''' items without the active flag. The quit path then saves and closes; otherwise the snapshot
    ''' is restored, replacing whatever nested dialogs left in menus, and the screen is redrawn with
    ''' the timers resumed.
    ''' </summary>
    Public Sub menuactions()

        ' Holds the menu state captured by backupto and put back by restorefrom on the non-quit
        ' path.
        Dim backup As New classmenu

        Dim result As Integer

        ' Stopped so header redraws and idle exits cannot fire while a modal list or prompt is
        ' open. They are re-enabled or kicked only on the non-quit path.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        'Special actions.
        menus.backupto(backup)
        ' The flag is tested as a single bit. Item-specific handling is skipped when the current
        ' item carries the active bit, whatever other bits flags holds.
        If (menus.item(menus.curpos).flags And classmenu.menuitemflag.active) = 0 Then

            ' Selection dispatches on cursor position: 0 opens an alist choice for the response, 1
            ' the scale list and 2 the tcs list. The action is then cleared to none so the quit
            ' test below does not see it.
            If menus.action And classmenu.menuaction.selected Then

                Select Case menus.curpos
                    Case 0
                        ' autolist receives config.read.response, the item name and the same
                        ' Asc("a") base that menuupdate adds when it looks up the value text.
                        alist.autolist(config.read.response, menus.item(menus.curpos).name, Asc("a"), 3)
                    Case 1
                        scalelisting()
                    Case 2
                        tclisting()
                End Select
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.autoup Or classmenu.menuaction.autodown)) Then

                ' Auto up/down steps only affect item 0. togglesetting receives the action value
                ' cast to a Byte together with the response setting.
                Select Case menus.curpos
                    Case 0
                        togglesetting(config.read.response, VariantType.Empty, 2, CType(menus.action, Byte))
                End Select

                ' Cleared whatever the position, so an auto step on item 1 or 2 is consumed with
                ' no effect.
                menus.action = classmenu.menuaction.none

            End If

        End If

        If menus.action And classmenu.menuaction.dma Then

        ElseIf CBool(menus.action And classmenu.menuaction.quit) Or _
                    menus.quittomeasurementdisplay Then

            ' Forces the action to exactly quit. The test after this block can then skip the
            ' restore even when the exit came from quittomeasurementdisplay, or from quit combined
            ' with other bits.
            menus.action = classmenu.menuaction.quit

            ' Saves, logs and sets optics.result.saved to noreading only when some setting differs
            ' from the load-time snapshot. Leaving without changes writes nothing.
            If config.read.different(backupread) Then
                config.read.save()
                syslog.add(classsyslog.types.log, "Reading configuration changed.")
                optics.result.saved = optics.enumsaved.noreading
            End If

            'Update the response type.
            If config.read.response <> backupread.response Then
                ' Runs only when the response value itself changed, independent of the save
                ' decision above.
                updatereadresponse()
            End If

            ' Setting DialogResult on a form shown with ShowDialog ends its modal loop. The
            ' restore below is skipped because the action is now quit.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        ' Any non-quit outcome puts the menu back and refreshes item 0, because the response may
        ' have changed. It then redraws through the cached g and resumes both timers.
        If menus.action <> classmenu.menuaction.quit Then

            menus.restorefrom(backup)
            menuupdate()

            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            ' Draws through the cached g rather than waiting for a Paint event, so the change
            ' shows immediately.
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True

            'Restart Idle timer
            menus.kickIdleExit(timerIdleExit)

        End If

    End Sub

    ''' <summary>
    ''' Loops on a list of the entries in scales. Each pass rebuilds alist, shows it and acts on the
    ''' chosen row. The first row adds a new scale from the library, a USB disk, the SD folder or
    ''' hand entry; any other row offers delete, edit or export for that scale. The loop ends only
    ''' when the main list is quit or quittomeasurementdisplay is set.
    ''' </summary>
    Private Function scalelisting() As Integer

        Dim i As Integer
        Dim result As Integer
        ' Cleared when the chosen scale is handed straight to MenuSetupReadingScales, which skips
        ' the delete/edit/export menu for it.
        Dim boolAllowCal As Boolean = True
        ' Marker strings for the first row. A selection is recognised by comparing the row text
        ' with these, so they must never equal a scale name.
        Dim strNewScale As String = _
            Chr(1) & "i" & Chr(2) & lang.values(35)
        Dim strNewScale2 As String = _
            Chr(1) & "id" & Chr(2) & lang.values(35)

        Do

            ' alist is rebuilt from scratch on every pass because the nested dialogs below reuse
            ' the same object and overwrite its title, items and cursor.
            alist.title = lang.titles(16)
            alist.curpos = 0
            alist.topitem = 0
            alist.items.Clear()
            ' With fewer than 100 scales the first row is strNewScale and leads to the add
            ' options. From 100 on it is strNewScale2, whose selection does nothing, so no more
            ' scales can be added from here.
            If scales.items.Count < 100 Then
                alist.items.Add(strNewScale)
            Else
                alist.items.Add(strNewScale2)
            End If
            ' Listing starts at scales.items(2), so the first two scales never appear here and
            ' cannot be deleted, edited or exported from this screen. Row r (r ≥ 1) shows
            ' scales.items(r + 1).
            For i = 2 To scales.items.Count - 1
                alist.items.Add(scales.items.Item(i).name)
            Next

            Dim listgraphics As Graphics = CreateGraphics()
            listgraphics.Dispose()

            ' The outcome of the list dialog is read back from alist.action and alist.curpos.
            frmOBDAREX_ListDialog.ShowDialog()

            If alist.action = classalist.actionresult.selected Then

                ' Add path. The source menu always offers names(62) at position 0 and names(63) at
                ' position 1. It then offers names(250) when scales are available on USB and
                ' names(251) when they are available on SD; those two are matched by text rather
                ' than by position.
                If CStr(alist.items.Item(alist.curpos)) = strNewScale Then

                    Dim strTemp As String

                    strTemp = lang.names(62) & vbTab & _
                              lang.names(63)

                    If scales.availableonUSB() Then
                        strTemp += vbTab + lang.names(250)
                    End If

                    If scales.availableonSD Then
                        strTemp += vbTab + lang.names(251)
                    End If

                    alist.showdialog(lang.titles(19), strTemp)

                    ' A quit in the source menu skips every add branch, and the listing loop
                    ' continues.
                    If alist.action = classalist.actionresult.selected Then

                        ' Position 0 is the library. Names are pulled from the database into a
                        ' tab-separated list and shown for a choice.
                        If alist.curpos = 0 Then

                            Dim strScaleList As String = ""

                            loadlibraryscales(strScaleList)
                            alist.showdialog(lang.names(62), strScaleList)

                            If alist.action = classalist.actionresult.selected Then

                                ' A negative findindex result means no existing scale matches, so
                                ' the library scale is loaded, logged and confirmed. Otherwise the
                                ' duplicate message dialogs(4) is shown and nothing changes.
                                If scales.findindex(alist.items.Item(alist.curpos), True) < 0 Then
                                    scales.loadlibraryscale(alist.items.Item(alist.curpos))
                                    syslog.add(classsyslog.types.log, "Scale " & _
                                               alist.items.Item(alist.curpos).ToString & " added from library.")
                                    msgpopup.showdialog(lang.dialogs(9), _
                                            lang.names(72), _
                                            lang.keyrefs(1) & ",,,", 2, False, False, False, False, False, False, False)
                                Else
                                    msgpopup.showdialog(lang.dialogs(9), _
                                            lang.dialogs(4), _
                                            lang.keyrefs(1) & ",,,", 3, False, False, False, False, False, False, False)
                                End If

                            End If

                        ElseIf alist.items.Item(alist.curpos).ToString = lang.names(250) Then

                            ' Browse a USB disk.

                            Dim strFiles() As String = {""}

                            ' availabeonUSB fills strFiles. The dialog rows are built from the
                            ' same array in order, so row k of the file list is strFiles(k), which
                            ' is what curpos indexes later.
                            If scales.availabeonUSB(strFiles) Then

                                ' This guard also keeps the Substring below from receiving a
                                ' length of -1 on an empty list.
                                If strFiles.Length > 0 Then

                                    Dim strFilesList As String = ""
                                    Dim j As Integer

                                    For j = 0 To strFiles.Length - 1
                                        strFilesList += strFiles(j) + vbTab
                                    Next
                                    ' Drops the trailing tab: files x and y give "x<tab>y<tab>"
                                    ' from the loop, and this leaves "x<tab>y".
                                    strFilesList = strFilesList.Substring(0, strFilesList.Length - 1)

                                    alist.showdialog(lang.names(253), strFilesList)

                                    If alist.action = classalist.actionresult.selected Then

                                        Dim strFilePath As String = ""
                                        ' The file is read from the single USB disk's root plus
                                        ' \Scales\. If singleusbdiskname returns False, nothing is
                                        ' loaded and no message is shown.
                                        If usbdisk.singleusbdiskname(strFilePath) Then
                                            Dim l_scale As New classscales.classscale
                                            If l_scale.loadfromfile( _
                                                                    strFilePath + "\Scales\" + _
                                                                    strFiles(alist.curpos)) Then
                                                ' A loaded scale is accepted only if its name
                                                ' matches no existing scale and then its id matches
                                                ' none; the id scan runs only after the name scan
                                                ' passes. Either clash shows dialogs(4) and nothing
                                                ' is added.
                                                Dim bnok As Boolean = True
                                                Dim k As Integer
                                                For k = 0 To scales.items.Count - 1
                                                    If l_scale.name = scales.items(k).name Then
                                                        bnok = False
                                                    End If
                                                Next k
                                                If bnok = True Then
                                                    For k = 0 To scales.items.Count - 1
                                                        If l_scale.id = scales.items(k).id Then
                                                            bnok = False
                                                        End If
                                                    Next k
                                                End If
                                                If bnok = True Then
                                                    Dim stb As New System.Text.StringBuilder
                                                    ' dialogsnext(300, 1) is used as a composite format
                                                    ' string filled with the new scale's name.
                                                    stb.AppendFormat(lang.dialogsnext(300, 1), l_scale.name)
                                                    scales.add(l_scale)
                                                    syslog.add(classsyslog.types.log, "Scale " & l_scale.name & " added from USB.")
                                                    msgpopup.showdialog(lang.dialogs(9), _
                                                                        stb.ToString, _
                                                                        ",,," & _
                                                                        lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                                Else
                                                    msgpopup.showdialog(lang.dialogs(9), _
                                                        lang.dialogs(4), _
                                                        ",,," & _
                                                        lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                                End If
                                            Else
                                                ' loadfromfile returning False gives the
                                                ' dialogs(299) message instead.
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                                    lang.dialogs(299), _
                                                                    ",,," & _
                                                                    lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        ElseIf alist.items.Item(alist.curpos).ToString = lang.names(251) Then

                            Dim strFiles() As String = {""}

                            ' Same flow as the USB branch, but files come from a fixed SD folder
                            ' and no disk lookup is needed.
                            If scales.availabeonSD(strFiles) Then

                                If strFiles.Length > 0 Then

                                    Dim strFilesList As String = ""
                                    Dim j As Integer

                                    For j = 0 To strFiles.Length - 1
                                        strFilesList += strFiles(j) + vbTab
                                    Next
                                    strFilesList = strFilesList.Substring(0, strFilesList.Length - 1)

                                    alist.showdialog(lang.names(253), strFilesList)

                                    If alist.action = classalist.actionresult.selected Then

                                        Dim filepath As String = ""
                                        Dim l_scale As New classscales.classscale
                                        If l_scale.loadfromfile( _
                                                                "\SDMemory\ADP400\User\Scales\" + _
                                                                strFiles(alist.curpos)) Then
                                            ' Same two-stage uniqueness check as the USB branch:
                                            ' name first, then id.
                                            Dim bnok As Boolean = True
                                            Dim k As Integer
                                            For k = 0 To scales.items.Count - 1
                                                If l_scale.name = scales.items(k).name Then
                                                    bnok = False
                                                End If
                                            Next k
                                            If bnok = True Then
                                                For k = 0 To scales.items.Count - 1
                                                    If l_scale.id = scales.items(k).id Then
                                                        bnok = False
                                                    End If
                                                Next k
                                            End If
                                            If bnok = True Then
                                                scales.add(l_scale)
                                                syslog.add(classsyslog.types.log, "Scale " & l_scale.name & " added from Network Transfer.")
                                                Dim stb As New System.Text.StringBuilder
                                                stb.AppendFormat(lang.dialogsnext(302, 1), l_scale.name)
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                                    stb.ToString, _
                                                                    ",,," & _
                                                                    lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                                ' The source file is deleted only after a successful
                                                ' add, so each file is imported once. Rejected or
                                                ' unreadable files stay in the folder.
                                                IO.File.Delete("\SDMemory\ADP400\User\Scales\" + strFiles(alist.curpos))
                                            Else
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogs(4), _
                                                    ",,," & _
                                                    lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                            End If
                                        Else
                                            ' Unreadable file: nothing is added or deleted.
                                            msgpopup.showdialog(lang.dialogs(9), _
                                                                lang.dialogs(299), _
                                                                ",,," & _
                                                                lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                        End If
                                    End If
                                End If
                            End If


                        Else

                            ' Hand entry (position 1 or any unmatched text). enterscaleitem in new
                            ' mode fills a fresh scale, which is added and logged only if every
                            ' prompt completed.
                            Dim tscale As New classscales.classscale
                            If enterscaleitem(tscale, 0, 0) Then
                                scales.add(tscale)
                                syslog.add(classsyslog.types.log, "Scale " & tscale.name & " added from data.")
                            End If
                        End If
                    End If

                ElseIf CStr(alist.items.Item(alist.curpos)) = strNewScale2 Then

                Else

                    ' Maps the row back to the scale index. The first row is the add marker and
                    ' listing began at index 2, so row 1 gives index 2 and row 5 gives index 6.
                    result = alist.curpos + 2 - 1

                    If instrument.isADS() AndAlso scales.items(result).equation = 104 Then
                        ' Note : We use the "Measure with a Scale" to calibrate exe scales :
                        ' So that we use the exact same code to calibrate a scale
                        ' (whether ADS or ADP). 
                        MenuSetupReadingScales.selectedscale = result
                        MenuSetupReadingScales.ShowDialog()
                        boolAllowCal = False
                    Else
                        boolAllowCal = True
                    End If

                    ' Builds the per-scale action menu: delete at position 0, edit at 1, and
                    ' export at 2 when it is offered.
                    If boolAllowCal Then
                        Dim strM As String

                        strM = lang.names(61)
                        strM += vbTab & lang.names(60)

                        ' Export (names(232)) is appended only when exactly one USB disk is
                        ' present and the scale's equation is 1. Otherwise the menu holds just
                        ' delete and edit.
                        If usbdisk.noofusbdisks(True) = 1 Then
                            If CInt(scales.items(result).equation) = 1 Then
                                strM += vbTab & lang.names(232)
                            End If
                        End If

                        ' Sort out deleting one of the standard scales :
                        alist.showdialog( _
                                        lang.titles(20) & scales.items(result).name, _
                                        strM)
                        ' A quit from the action menu falls through to the reset at the end of the
                        ' pass and the list is shown again.
                        If alist.action = classalist.actionresult.selected Then
                            If alist.curpos = 0 Then
                                msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogs(2) & lang.dialogs(3), _
                                               lang.keyrefs(1) & ",," & _
                                           lang.keyrefs(18) & "," & _
                                            lang.keyrefs(19), 4, False, False, False, False, False, False, False)
                                ' Only popup result 4 proceeds with deletion; any other result
                                ' leaves the scale.
                                If msgpopup.result = 4 Then
                                    Dim bused As Boolean = False
                                    Dim searchmethod As classmethods.classmethod
                                    ' Every method is checked. A scale named by any method is kept
                                    ' and the dialogs(76)-(78) message shown. Removal goes by
                                    ' name, so it relies on names being unique, which the add and
                                    ' edit paths enforce.
                                    For Each searchmethod In methods.items
                                        If searchmethod.scale = scales.items(result).name Then
                                            bused = True
                                        End If
                                    Next
                                    If bused Then
                                        msgpopup.showdialog(lang.dialogs(9), _
                                                            lang.dialogs(76) & _
                                                            lang.dialogs(77) & _
                                                            lang.dialogs(78), _
                                                            ",,," & _
                                                            lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                    Else
                                        syslog.add(classsyslog.types.log, "Scale " & scales.items(result).name & " deleted.")
                                        scales.remove(scales.items(result).name)
                                    End If
                                End If
                            ElseIf alist.curpos = 1 Then
                                ' Only scales with an empty codeno are edited through
                                ' enterscaleitem, working on a copy. Scales with a codeno go to
                                ' MenuSetupReadingScales when equation lies between 102 and 107,
                                ' and are otherwise left unchanged.
                                If scales.items(result).codeno = "" Then
                                    Dim newscale As New classscales.classscale
                                    scales.copycontents(scales.items(result), newscale)
                                    ' ignoreitem = result lets the edited scale keep its own name
                                    ' and id through the clash checks. Because ignoreitem is a
                                    ' Byte, result must be 0–255. scales.edit replaces entry
                                    ' result only when editing completed.
                                    If enterscaleitem(newscale, 1, result) Then
                                        syslog.add(classsyslog.types.log, "Scale " & newscale.name & " altered.")
                                        scales.edit(newscale, result)
                                    End If
                                Else
                                    If scales.items(result).equation >= 102 And scales.items(result).equation <= 107 Then
                                        ' Note : We use the "Measure with a Scale" to calibrate fixed scales 
                                        ' in the ADP (the alternative would be to just alter the "x" constant) :
                                        MenuSetupReadingScales.selectedscale = result
                                        MenuSetupReadingScales.ShowDialog()
                                    End If
                                End If
                            ElseIf alist.curpos = 2 Then
                                ' Export asks for a file name of up to 64 characters, prefilled
                                ' with the scale name, with a note showing the target folder. The
                                ' note is cleared right after so later alphain prompts do not show
                                ' it.
                                alphain.title = lang.names(232)
                                alphain.caption = lang.names(252)
                                alphain.text = scales.items(result).name
                                alphain.allowcase = False : alphain.lcase = True
                                alphain.maxtextlen = 64
                                alphain.note = lang.dialogs(307) & "\Scales"
                                alphain.showdialog()
                                alphain.note = ""
                                If alphain.action = classalphain.alphainaction.enter Then
                                    Dim bool As Boolean = True
                                    ' Every failure ends in the single dialogs(282) message: an
                                    ' invalid name, no single USB disk, folder creation throwing,
                                    ' a declined overwrite, or savetofile returning False.
                                    If validatefilename(alphain.text) Then
                                        Dim strfoldername As String = ""
                                        Dim strfilename As String = ""
                                        If Not usbdisk.singleusbdiskname(strfoldername) Then
                                            bool = False
                                        End If
                                        ' The suffix is appended even after a failed lookup, but
                                        ' bool is already False then, so the folder is never
                                        ' touched.
                                        strfoldername += "\Scales"
                                        If bool AndAlso Not Directory.Exists(strfoldername) Then
                                            Try
                                                Directory.CreateDirectory(strfoldername)
                                            Catch ex As Exception
                                                bool = False
                                            End Try
                                        End If
                                        If bool Then
                                            ' The target is <usb root>\Scales\<name>.usc. An
                                            ' existing file is overwritten only when the popup
                                            ' returns 4.
                                            strfilename = strfoldername + "\" + alphain.text + ".usc"
                                            If File.Exists(strfilename) Then
                                                If msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogsnext(304, 1), _
                                                    lang.keyrefsmuli(1, 0, 18, 19), 4, False, False, False, False, False, False, False) <> 4 Then
                                                    bool = False
                                                End If
                                            End If
                                        End If
                                        If bool Then
                                            ' Success shows dialogs(306) followed by the full path
                                            ' on a new line.
                                            If scales.items(result).savetofile(strfilename) Then
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogs(306) & vbCrLf & strfilename, _
                                                    ",,," & lang.keyrefs(16), 2, False, False, False, False, False, False, False)
                                            Else
                                                bool = False
                                            End If
                                        End If
                                    Else
                                        bool = False
                                    End If
                                    If bool = False Then
                                        msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogs(282), _
                                                    ",,," & _
                                                    lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Nested dialogs leave their own result in alist.action, so it is reset to
                ' selected. Otherwise a quit in a sub-dialog would end the whole listing loop;
                ' only a quit from the main list, which skips this line, ends it.
                alist.action = classalist.actionresult.selected
            End If
        Loop Until alist.action = classalist.actionresult.quit Or _
            menus.quittomeasurementdisplay

    End Function

    ''' <summary>
    ''' Prompts for a scale's name, ID, six constants, offset and display format, writing each into
    ''' tempscale as it is accepted, and returns True only if every step completes. mode 0 starts
    ''' blank and rejects any name or ID already in scales. A nonzero mode prefills from tempscale
    ''' and ignores a clash with entry ignoreitem, the scale being edited. The first failure skips
    ''' all later prompts.
    ''' </summary>
    Public Function enterscaleitem(ByRef tempscale As classscales.classscale, ByVal mode As Byte, Optional ByVal ignoreitem As Byte = 0) As Boolean

        ' Once False it stays False, and every later stage is skipped.
        Dim biosok As Boolean = True
        Dim i As Integer
        Dim n As Byte
        Dim x As Integer
        Dim offsetdone As Boolean = False
        Dim tempscaleb As New classscales.classscale
        tempscaleb = tempscale

        biosok = True
        ' The title is names(74) in edit mode and names(75) for a new scale. It is reused as the
        ' title of the constant prompts below.
        If mode Then
            alphain.title = lang.names(74)
        Else
            alphain.title = lang.names(75)
        End If

        ' Asks again while Enter is pressed on an empty field, so only a non-empty name or a quit
        ' leaves the loop. Names are limited to 16 characters.
        Do
            With alphain
                .caption = lang.names(76)
                .maxtextlen = 16
                .allowcase = False : .lcase = True
                If mode Then
                    .text = tempscale.name
                Else
                    .text = ""
                End If
                .showdialog()
            End With
        Loop While alphain.action = classalphain.alphainaction.enter And alphain.text = ""

        If alphain.action = classalphain.alphainaction.enter Then
            ' Every scale is compared. In edit mode the entry at ignoreitem is skipped, so an
            ' unchanged name passes. A clash shows dialogs(4) and fails the whole entry rather
            ' than asking again.
            For i = 0 To scales.items.Count - 1
                If alphain.text = scales.items(i).name Then
                    If mode = 0 Then
                        biosok = False
                    Else
                        If ignoreitem <> i Then
                            biosok = False
                        End If
                    End If
                End If
            Next
            If biosok Then
                tempscale.name = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), _
                                    lang.dialogs(4), _
                                    lang.keyrefs(1) + ",,,", 3, False, False, False, False, False, False, False)
            End If
        Else
            biosok = False
        End If

        If biosok Then

            ' ID prompt, at most 2 characters. The loop ends on quit, on any text, or on
            ' quittomeasurementdisplay. A duplicate ID is handled like a duplicate name.
            Do
                With alphain
                    .caption = "ID:"
                    .maxtextlen = 2
                    .allowcase = False : .lcase = True
                    If mode Then
                        .text = tempscale.id
                    Else
                        .text = ""
                    End If
                    .showdialog()

                End With
                If alphain.action = classalphain.alphainaction.enter Then
                    For i = 0 To scales.items.Count - 1
                        If alphain.text = scales.items(i).id Then
                            If mode = 0 Then
                                biosok = False
                            Else
                                If ignoreitem <> i Then
                                    biosok = False
                                End If
                            End If
                        End If
                    Next
                    If biosok Then
                        tempscale.id = alphain.text
                    Else
                        msgpopup.showdialog(lang.dialogs(9), _
                                            lang.dialogs(4), _
                                            lang.keyrefs(1) + ",,,", 3, False, False, False, False, False, False, False)
                    End If
                Else
                    biosok = False
                End If
            Loop Until alphain.action = classalphain.alphainaction.quit Or _
                        alphain.text.Length > 0 Or _
                        menus.quittomeasurementdisplay

            Dim strOptions() As String
            If biosok Then
                ' Constants are asked in order, A to F: n = 0 gives the caption names(77) + "A",
                ' and n = 5 gives "F". An infinite value is not stored, and n does not advance, so
                ' the same constant is asked again. Quitting any of these prompts fails the entry.
                n = 0
                Do
                    With numin
                        'Normal entered constant input.
                        .title = alphain.title
                        ' numin is shared, so its format, range states, value and caption are set
                        ' on every pass.
                        .dform = 256
                        .minst = classnumin.states.negative
                        .maxst = classnumin.states.negativeexp
                        If mode Then
                            .value = tempscale.consts(n)
                        Else
                            .value = 0.0
                        End If
                        .caption = lang.names(77) + Chr(Asc("A") + n) + ":"
                        .showdialog()
                        If .action = classnumin.actionresults.entered Then
                            If Not Single.IsInfinity(numin.value) Then
                                tempscale.consts(n) = numin.value
                                n += 1
                            End If
                        Else
                            biosok = False
                        End If
                    End With
                Loop Until n = 6 Or numin.action <> classnumin.actionresults.entered

                If biosok Then
                    ' Offset prompt. The inner loop asks again while an entered value is infinite.
                    ' Zero is accepted at once; a nonzero offset needs confirmation with popup
                    ' result 4. Declining sets the value to 0 without finishing, so the prompt is
                    ' shown again, prefilled as before. Quitting fails the entry but still sets
                    ' offsetdone so the loop ends.
                    Do
                        Do
                            'Entered offset input.
                            With numin
                                .caption = lang.names(78)
                                .dform = 128
                                .minst = classnumin.states.negative
                                .maxst = classnumin.states.negativeexp
                                If mode Then
                                    .value = tempscale.offset
                                Else
                                    .value = 0.0
                                End If
                                .showdialog()
                            End With
                        Loop While numin.action = classnumin.actionresults.entered And _
                           Single.IsInfinity(numin.value)
                        If numin.action = classnumin.actionresults.quit Then
                            biosok = False
                            offsetdone = True
                        Else
                            If numin.value = 0.0F Then
                                offsetdone = True
                            Else
                                If msgpopup.showdialog(lang.dialogs(9), _
                                lang.dialogs(134) & vbCrLf & _
                                    lang.names(128) & "=" & _
                                    numin.value.ToString, _
                                lang.keyrefsmuli(0, 0, 18, 19), 4, False, False, False, False, False, False, False) = 4 Then
                                    offsetdone = True
                                Else
                                    numin.value = 0.0F
                                End If
                            End If
                        End If
                    Loop Until offsetdone

                End If
            End If

            If biosok Then
                ' The offset comes from numin.value, which still holds the last accepted entry, so
                ' no numin dialog may run between the offset loop and here.
                tempscale.offset = numin.value
                alist.clear(lang.names(64))
                ' Display format choices showing three, two and one decimal places at positions 0,
                ' 1 and 2.
                strOptions = {"  0.000", _
                              "   0.00", _
                              "    0.0"}
                For x = 0 To strOptions.Count - 1
                    alist.items.Add(strOptions(x))
                Next

                If mode Then
                    ' Preselects the stored format from the upper bits of dform, which hold 3
                    ' minus the position. For example, dform 35 gives 35 >> 4 = 2, and 3 - 2 =
                    ' position 1.
                    alist.curpos = 3 - (tempscale.dform >> 4)
                Else
                    alist.curpos = 0
                End If
                alist.showdialog("", "")
                If alist.action = classalist.actionresult.quit Then
                    biosok = False
                Else
                    ' Encodes the choice: position p gives ((3 - p) << 4) + p + 2, so p = 0 → 50,
                    ' p = 1 → 35 and p = 2 → 20. The upper nibble matches the decimals shown,
                    ' which is what the preselect above reads. Clearing codeno lets the codeno
                    ' check in scalelisting route this scale to enterscaleitem for later edits.
                    tempscale.dform = ((3 - alist.curpos) << 4) + alist.curpos + 2
                    tempscale.codeno = ""
                End If
            End If
        End If
        If biosok = False Then
            tempscale = tempscaleb
        End If
        Return biosok
    End Function

    ''' <summary>
    ''' Reads the name column of the scales table from the library database into a 201-slot array.
    ''' It appends the names to the ByRef string, tab-separated, with the trailing tab removed. The
    ''' parameter shadows the global scales, so inside this function scales is only the text being
    ''' built. Returns True on every path.
    ''' </summary>
    Public Function loadlibraryscales(ByRef scales As String) As Boolean

        Dim names(200) As String
        Dim i As Integer

        Call SQL.DB_Open(True, "\SDMemory\ADP400\Databases\libraryscales.sdf", _
                           "DATABASE_PASSWORD")
        ' Fills names from the start of the array; slots the read does not reach stay Nothing.
        Call SQL.Get_Column("name", "scales", names, "", "")
        Call SQL.DB_Open(False, "", "")

        i = 0
        ' Collects names until the first empty slot. VB's string comparison treats a Nothing slot
        ' as equal to "", so the loop also stops where the data ends.
        While names(i) <> ""
            scales = scales & names(i) & vbTab
            i += 1
        End While

        ' Trims the trailing tab only when at least one name was added; an empty result stays
        ' empty.
        If i > 0 Then
            scales = scales.Substring(0, scales.Length - 1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same listing loop as scalelisting, applied to tcs. Each pass rebuilds alist: the first row
    ''' adds an entry (from USB, SD or hand entry), and other rows offer delete, edit or export.
    ''' Unlike scales, edit here has no codeno condition, and export only needs exactly one USB
    ''' disk.
    ''' </summary>
    Private Function tclisting() As Integer

        Dim i, n As Integer
        Dim biosok As Boolean = True
        Dim strNewTc As String = _
             Chr(1) & "i" & Chr(2) & lang.values(35)
        Dim strNewTc2 As String = _
             Chr(1) & "id" & Chr(2) & lang.values(35)

        Do

            alist.title = lang.names(51)
            alist.curpos = 0
            alist.topitem = 0
            alist.items.Clear()
            ' With fewer than 100 entries the first row leads to the add options. From 100 on,
            ' strNewTc2 is shown and selecting it does nothing.
            If tcs.items.Count < 100 Then
                alist.items.Add(strNewTc)
            Else
                alist.items.Add(strNewTc2)
            End If

            ' The first listed index is 3, or 4 when instrument.isADS() is True, so the leading
            ' entries are not reachable for delete, edit or export from here.
            Dim n1 As Integer = 3
            If instrument.isADS() = True Then
                n1 += 1
            End If
            For i = n1 To tcs.items.Count - 1
                alist.items.Add(tcs.items.Item(i).name)
            Next

            Dim listgraphics As Graphics = CreateGraphics()
            listgraphics.Dispose()

            frmOBDAREX_ListDialog.ShowDialog()

            If alist.action = classalist.actionresult.selected Then

                If CStr(alist.items.Item(alist.curpos)) = strNewTc Then

                    Dim brbrowseUSB As Boolean = False
                    Dim brbrowseSD As Boolean = False
                    ' When neither source is available the source menu is skipped and the action
                    ' is forced to selected. Both browse flags then stay False and the hand-entry
                    ' branch runs directly; choosing names(63) in the menu has the same effect.
                    If tcs.availableonUSB() Or tcs.availableonSD() Then

                        Dim strTemp As String = lang.names(63)
                        If tcs.availableonUSB() Then
                            strTemp += vbTab + lang.names(250)
                        End If
                        If tcs.availableonSD() Then
                            strTemp += vbTab + lang.names(251)
                        End If

                        alist.showdialog(lang.names(255), strTemp)

                        If alist.action = classalist.actionresult.selected Then
                            If alist.items.Item(alist.curpos).ToString = lang.names(250) Then
                                brbrowseUSB = True
                            ElseIf alist.items.Item(alist.curpos).ToString = lang.names(251) Then
                                brbrowseSD = True
                            End If
                        End If
                    Else
                        alist.action = classalist.actionresult.selected
                    End If

                    ' A quit in the source menu skips every add branch.
                    If alist.action = classalist.actionresult.selected Then
                        If brbrowseUSB Then

                            Dim strFiles() As String = {""}

                            ' tcs.availabeonUSB fills strFiles. Row k of the file list is
                            ' strFiles(k), which curpos indexes below.
                            If tcs.availabeonUSB(strFiles) Then

                                If strFiles.Length > 0 Then

                                    Dim strFilesList As String = ""
                                    Dim j As Integer

                                    For j = 0 To strFiles.Length - 1
                                        strFilesList += strFiles(j) + vbTab
                                    Next
                                    ' Drops the trailing tab the loop leaves; the Length > 0 guard
                                    ' keeps this from getting -1.
                                    strFilesList = strFilesList.Substring(0, strFilesList.Length - 1)

                                    alist.showdialog(lang.names(254), strFilesList)

                                    If alist.action = classalist.actionresult.selected Then

                                        Dim strFilePath As String = ""
                                        ' Files come from <usb root>\TCs\. A loaded entry is
                                        ' accepted only when its name is new and then its id is
                                        ' new too.
                                        If usbdisk.singleusbdiskname(strFilePath) Then
                                            Dim l_tc As New classtcs.classtc
                                            If l_tc.loadfromfile( _
                                                            strFilePath + "\TCs\" + _
                                                            strFiles(alist.curpos)) Then
                                                Dim bnok As Boolean = True
                                                Dim k As Integer
                                                For k = 0 To tcs.items.Count - 1
                                                    If l_tc.name = tcs.items(k).name Then
                                                        bnok = False
                                                    End If
                                                Next k
                                                If bnok = True Then
                                                    For k = 0 To tcs.items.Count - 1
                                                        If l_tc.id = tcs.items(k).id Then
                                                            bnok = False
                                                        End If
                                                    Next k
                                                End If
                                                If bnok = True Then
                                                    tcs.add(l_tc)
                                                    Dim stb As New System.Text.StringBuilder
                                                    ' dialogsnext(300, 1) is used as a format string
                                                    ' filled with the entry's name.
                                                    stb.AppendFormat(lang.dialogsnext(300, 1), l_tc.name)
                                                    msgpopup.showdialog(lang.dialogs(9), _
                                                        stb.ToString, ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                                    syslog.add(classsyslog.types.log, "File " & l_tc.name & " added from USB.")
                                                Else
                                                    msgpopup.showdialog(lang.dialogs(9), _
                                                        lang.dialogs(4), ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                                End If
                                            Else
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogs(299), ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                            End If
                                        End If
                                    End If

                                End If
                            End If

                        ElseIf brbrowseSD Then

                            Dim strFiles() As String = {""}

                            ' SD variant of the import, reading from a fixed folder with no disk
                            ' lookup.
                            If tcs.availabeonSD(strFiles) Then

                                If strFiles.Length > 0 Then

                                    Dim strFilesList As String = ""
                                    Dim j As Integer

                                    For j = 0 To strFiles.Length - 1
                                        strFilesList += strFiles(j) + vbTab
                                    Next
                                    strFilesList = strFilesList.Substring(0, strFilesList.Length - 1)

                                    alist.showdialog(lang.names(254), strFilesList)


                                    If alist.action = classalist.actionresult.selected Then

                                        Dim l_tc As New classtcs.classtc
                                        If l_tc.loadfromfile( _
                                                        "\SDMemory\ADP400\User\TCs\" + _
                                                        strFiles(alist.curpos)) Then
                                            Dim bnok As Boolean = True
                                            Dim k As Integer
                                            For k = 0 To tcs.items.Count - 1
                                                If l_tc.name = tcs.items(k).name Then
                                                    bnok = False
                                                End If
                                            Next k
                                            If bnok = True Then
                                                For k = 0 To tcs.items.Count - 1
                                                    If l_tc.id = tcs.items(k).id Then
                                                        bnok = False
                                                    End If
                                                Next k
                                            End If
                                            If bnok = True Then
                                                tcs.add(l_tc)
                                                Dim stb As New System.Text.StringBuilder
                                                stb.AppendFormat(lang.dialogsnext(302, 1), l_tc.name)
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                                        stb.ToString, ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                                syslog.add(classsyslog.types.log, "TC " & l_tc.name & " added from Network Transfer.")
                                                ' Deleted from the SD folder only after a successful
                                                ' add, so each transferred file is imported once.
                                                IO.File.Delete("\SDMemory\ADP400\User\TCs\" + strFiles(alist.curpos))
                                            Else
                                                msgpopup.showdialog(lang.dialogs(9), _
                                                           lang.dialogs(4), ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                            End If
                                        Else
                                            msgpopup.showdialog(lang.dialogs(9), _
                                                lang.dialogs(299), ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                        End If
                                    End If

                                End If
                            End If

                        Else
                            Dim ltempt As New classtcs.classtc
                            ' Hand entry in new mode; the entry is added and logged only when
                            ' entertcitem completes.
                            If entertcitem(ltempt, 0, 0) Then
                                tcs.add(ltempt)
                                syslog.add(classsyslog.types.log, "TC " & ltempt.name & " added.")
                            End If
                        End If
                    End If

                ElseIf CStr(alist.items.Item(alist.curpos)) = strNewTc2 Then

                Else
                    ' Row to index: with n1 = 3, row 1 gives n = 3; with n1 = 4, row 1 gives 4.
                    n = alist.curpos + n1 - 1

                    Dim stemp As String = lang.names(61)
                    stemp += vbTab & lang.names(60)

                    ' Export is offered at position 2 whenever exactly one USB disk is present,
                    ' with no condition on the entry itself.
                    If usbdisk.noofusbdisks(True) = 1 Then
                        stemp += vbTab & lang.names(232)
                    End If

                    alist.showdialog(lang.names(80) & tcs.items(n).name, stemp)

                    If alist.action = classalist.actionresult.selected Then
                        If alist.curpos = 0 Then
                            msgpopup.showdialog(lang.dialogs(9), _
                                                lang.dialogs(2) & lang.dialogs(3), _
                                   lang.keyrefs(1) & ",," & _
                               lang.keyrefs(18) & "," & _
                                lang.keyrefs(19), 4, False, False, False, False, False, False, False)
                            ' Deletion needs popup result 4 and no method whose tc equals this
                            ' entry's name. Removal then goes by name.
                            If msgpopup.result = 4 Then
                                Dim bused As Boolean = False
                                Dim searchmethod As classmethods.classmethod
                                For Each searchmethod In methods.items
                                    If searchmethod.tc = tcs.items(n).name Then
                                        bused = True
                                    End If
                                Next
                                If bused Then
                                    'TC in use by a method, so can't be deleted...
                                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(83, 2), ",,," & lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                Else
                                    syslog.add(classsyslog.types.log, "TC " & tcs.items(n).name & " deleted.")
                                    tcs.remove(tcs.items(n).name)
                                End If

                            End If

                        ElseIf alist.curpos = 1 Then

                            Dim newtc As New classtcs.classtc
                            tcs.copycontents(tcs.items(n), newtc)
                            ' Edits a copy with ignoreitem = n, so the entry's own name and id do
                            ' not count as clashes. n must fit in a Byte. tcs.edit replaces entry
                            ' n only on success.
                            If entertcitem(newtc, 1, n) Then
                                syslog.add(classsyslog.types.log, "TC " & newtc.name & " altered.")
                                tcs.edit(newtc, n)
                            End If

                        ElseIf alist.curpos = 2 Then

                            ' Export prompt like the scale one: up to 64 characters, prefilled
                            ' with the entry name, with a note naming the \TCs folder that is
                            ' cleared afterwards.
                            alphain.title = lang.names(232)
                            alphain.caption = lang.names(252)
                            alphain.text = tcs.items(n).name

                            alphain.allowcase = False : alphain.lcase = True
                            alphain.note = lang.dialogs(307) & "\TCs"
                            alphain.maxtextlen = 64
                            alphain.showdialog()
                            alphain.note = ""

                            If alphain.action = classalphain.alphainaction.enter Then
                                ' biosok carries over from earlier passes of the loop, so it is
                                ' reset before the export checks.
                                biosok = True
                                If validatefilename(alphain.text) Then
                                    Dim strfoldername As String = ""
                                    Dim strfilename As String = ""
                                    If Not usbdisk.singleusbdiskname(strfoldername) Then
                                        biosok = False
                                    End If
                                    strfoldername += "\TCs"
                                    If biosok AndAlso Not Directory.Exists(strfoldername) Then
                                        Try
                                            Directory.CreateDirectory(strfoldername)
                                        Catch ex As Exception
                                            biosok = False
                                        End Try
                                    End If
                                    If biosok Then
                                        ' The target is <usb root>\TCs\<name>.utc. An existing
                                        ' file is overwritten only when the popup returns 4.
                                        strfilename = strfoldername + "\" + alphain.text + ".utc"
                                        If File.Exists(strfilename) Then
                                            If msgpopup.showdialog(lang.dialogs(9), _
                                                    lang.dialogsnext(304, 1), _
                                                    lang.keyrefsmuli(1, 0, 18, 19), 4, False, False, False, False, False, False, False) <> 4 Then
                                                biosok = False
                                            End If
                                        End If
                                    End If
                                    If biosok Then
                                        If tcs.items(n).savetofile(strfilename) Then
                                            msgpopup.showdialog(lang.dialogs(9), _
                                                lang.dialogs(306) & vbCrLf & strfilename, _
                                                ",,," & lang.keyrefs(16), 2, False, False, False, False, False, False, False)
                                        Else
                                            biosok = False
                                        End If
                                    End If
                                Else
                                    biosok = False
                                End If
                                ' Any failed step (name, disk, folder, overwrite or save) ends in
                                ' the one dialogs(282) message.
                                If biosok = False Then
                                    msgpopup.showdialog(lang.dialogs(9), _
                                                        lang.dialogs(282), _
                                                        ",,," & _
                                                        lang.keyrefs(16), 3, False, False, False, False, False, False, False)
                                End If
                            End If
                        End If
                    End If
                End If

                ' Reset so that a quit left by a nested dialog does not end the listing loop; only
                ' a quit from the main list does.
                alist.action = classalist.actionresult.selected
            End If

        Loop Until alist.action = classalist.actionresult.quit Or _
            menus.quittomeasurementdisplay
    End Function

    ''' <summary>
    ''' Prompts for a tcs entry's name, ID and a single constant, storing each in temptc as it is
    ''' accepted, and returns True only if all three steps complete. mode 0 starts blank and rejects
    ''' names and IDs already present. A nonzero mode prefills from temptc and ignores clashes with
    ''' entry ignoreitem.
    ''' </summary>
    Public Function entertcitem(ByRef temptc As classtcs.classtc, ByVal mode As Byte, Optional ByVal ignoreitem As Byte = 0) As Boolean

        Dim biosok As Boolean = True
        Dim i As Integer
        Dim temptcb As New classtcs.classtc

        temptcb = temptc

        biosok = True

        ' The title is names(81) in edit mode and names(82) for a new entry; the constant prompt
        ' reuses it.
        If mode Then
            alphain.title = lang.names(81)
        Else
            alphain.title = lang.names(82)
        End If

        ' Asks again on Enter with an empty field; names are limited to 16 characters.
        Do
            With alphain
                .caption = lang.names(76)
                .maxtextlen = 16
                .allowcase = False : .lcase = True
                If mode Then
                    .text = temptc.name
                Else
                    .text = ""
                End If
                .showdialog()
            End With
        Loop While alphain.action = classalphain.alphainaction.enter And alphain.text = ""

        ' A name clash with any entry other than ignoreitem, in edit mode, fails the whole entry
        ' after showing dialogs(4).
        If alphain.action = classalphain.alphainaction.enter Then
            For i = 0 To tcs.items.Count - 1
                If alphain.text = tcs.items(i).name Then
                    If mode = 0 Then
                        biosok = False
                    Else
                        If ignoreitem <> i Then
                            biosok = False
                        End If
                    End If
                End If
            Next
            If biosok Then
                temptc.name = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), _
                                            lang.dialogs(4), _
                                            lang.keyrefs(1) + ",,,", 3, False, False, False, False, False, False, False)
            End If
        Else
            biosok = False
        End If

        If biosok Then
            ' ID prompt of at most 2 characters. Unlike the scale version, this loop does not also
            ' stop on quittomeasurementdisplay.
            Do
                With alphain
                    .caption = "ID:"
                    .maxtextlen = 2
                    .allowcase = False : .lcase = True
                    If mode Then
                        .text = temptc.id
                    Else
                        .text = ""
                    End If
                    .showdialog()
                End With
                If alphain.action = classalphain.alphainaction.enter Then
                    For i = 0 To tcs.items.Count - 1
                        If alphain.text = tcs.items(i).id Then
                            If mode = 0 Then
                                biosok = False
                            Else
                                If ignoreitem <> i Then
                                    biosok = False
                                End If
                            End If
                        End If
                    Next
                    If biosok Then
                        temptc.id = alphain.text
                    Else
                        msgpopup.showdialog(lang.dialogs(9), _
                                            lang.dialogs(4), _
                                            lang.keyrefs(1) + ",,,", 3, False, False, False, False, False, False, False)
                    End If
                Else
                    biosok = False
                End If
            Loop Until alphain.action = classalphain.alphainaction.quit Or _
                        alphain.text.Length > 0

            ' Only consts(0) is asked for, captioned with names(77) trimmed plus a colon. An
            ' infinite entry is not stored: the previous constant is kept and the step still
            ' counts as done. Only a quit fails it.
            If biosok Then
                With numin
                    'Normal entered constant input.
                    .title = alphain.title
                    .dform = 256
                    .minst = classnumin.states.negative
                    .maxst = classnumin.states.negativeexp
                    If mode Then
                        .value = temptc.consts(0)
                    Else
                        .value = 0.0
                    End If
                    .caption = lang.names(77).Trim + ":"
                    .showdialog()
                    If .action = classnumin.actionresults.entered Then
                        If Not Single.IsInfinity(numin.value) Then
                            temptc.consts(0) = numin.value
                        End If
                    Else
                        biosok = False
                    End If
                End With
            End If
        End If

        If biosok = False Then
            temptc = temptcb
        End If

        Return biosok
    End Function

    ''' <summary>
    ''' Records the key, restarts the idle timer and lets menus interpret it. menuactions runs only
    ''' when menus set some action bits.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        'Record keypress.
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        'Pass through to menu handler.
        menus.Menu_KeyPress(sender, e)

        'Process menu result.
        If menus.action Then
            menuactions()
        End If

    End Sub

    ''' <summary>
    ''' KeyDown only gives the pressed look. Each function or navigation key calls the matching soft
    ''' key's MouseDown with no event args, which those handlers never read; the action itself
    ''' happens on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        'Handle control keys.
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

        ' When buttonheld is set, one release is swallowed and the flag cleared. Otherwise keys
        ' map to the soft key's MouseUp, which restores its colour and runs its click action.
        If Me.buttonheld = False Then

            'record keypress.
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            'Handle control keys.
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)

                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)

                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)

                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)

                Case Keys.Left      'Autoincrement/toggle down.

                    ' Left and right act only on items with the autoinc bit. They set left or
                    ' right as the action and run menuactions at once.
                    If (menus.item(menus.curpos).flags And classmenu.menuitemflag.autoinc) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right     'Autoincrement/toggle up.

                    If (menus.item(menus.curpos).flags And classmenu.menuitemflag.autoinc) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select

        Else
            Me.buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' Full repaint: the background, frame and menu are drawn onto the Paint graphics, separately
    ''' from the cached g that menuactions uses.
    ''' </summary>
    Private Sub MenuSetupReading_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)

    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        ' Saves key statistics whenever the form closes, including the close triggered by
        ' DialogResult in menuactions.
        stats.save()

    End Sub

    Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        ' Releases the Graphics held in g, the last one created in Load.
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Soft key A quits: it sets the quit action and lets menuactions save any changes and close.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.quit
        menuactions()

    End Sub

    ''' <summary>
    ''' Soft key B moves the cursor up and redraws through g without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        'Manually handle cursor movement.
        menus.Menu_Up()
        menus.drawmenu(g)

    End Sub

    ''' <summary>
    ''' Soft key C moves the cursor down and redraws through g without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        'Manually handle cursor movement.
        menus.Menu_Down()
        menus.drawmenu(g)

    End Sub

    ''' <summary>
    ''' Soft key D selects the current item through menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.selected
        menuactions()

    End Sub

    ''' <summary>
    ''' Called directly by menu_KeyDown as well as by mouse presses. It only restarts the idle timer
    ''' and shows the pressed colour.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub

    ''' <summary>
    ''' The release restores the up colour and then runs the click action, so the action fires on
    ''' release, not on press.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)

    End Sub

    ''' <summary>
    ''' Labels soft key A with keyrefs(1).
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, _
            stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ''' <summary>
    ''' Pressed look for soft key B; also reached from the F2 and Up keys.
    ''' </summary>
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub

    ''' <summary>
    ''' The release restores the colour and runs the upward cursor move.
    ''' </summary>
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, _
            stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ''' <summary>
    ''' Pressed look for soft key C; also reached from the F3 and Down keys.
    ''' </summary>
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN

    End Sub

    ''' <summary>
    ''' The release restores the colour and runs the downward cursor move.
    ''' </summary>
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, _
            stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ''' <summary>
    ''' Pressed look for soft key D; also reached from the F4 and Enter keys.
    ''' </summary>
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        'Restart Idle timer
        menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub

    ''' <summary>
    ''' The release restores the colour and runs the selection through menuactions.
    ''' </summary>
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, _
            stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ''' <summary>
    ''' Redraws the header bitmap with the current title and reassigns it to the picture box so the
    ''' new image is shown. The timer is enabled after Load and paused during menuactions.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' Idle timeout: menus.actionIdleExit is called first, then menuactions processes whatever
    ''' action menus now holds.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        menus.actionIdleExit()
        menuactions()

    End Sub

    ''' <summary>
    ''' Public flag. When True, menu_KeyUp ignores one key release and sets it back to False.
    ''' </summary>
    Public buttonheld As Boolean

End Class
