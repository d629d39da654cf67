' A settings menu that switches method use and nominal hiding on or off, picks the method
' selection mode, and prints or exports the method list. Keys and the four soft buttons set
' globals.menus.action and call menuactions. menuactions applies the change and calls menuupdate,
' which rebuilds the enable flags, the visible item count and the value texts from
' globals.methods. On quit, the usemethods value saved at Load is compared with the current one to
' decide which follow-up steps run. The settings are then saved and the form is closed with
' Cancel.
Option Explicit On

Public Class MenuSetupMethodSettings

#Region "Fields"

  ' menu id of this menu
  Private presetmenuindex As Integer = 16
    '  setting to evaluate if quicklist access was changed
    Private backupusemethods As Byte
    ''' <summary>
    ''' Taken at Load from globals.methods.hidenom, alongside backupusemethods. On quit, menuactions
    ''' compares backupusemethods with the live value to detect that method use was switched on or
    ''' off.
    ''' </summary>
    Private backuphidenom As Byte

    ''' <summary>
    ''' Header image 480 pixels wide and globals.headerheight tall. It is redrawn by screenchanged
    ''' and timerUpdateHeader, then shown in picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' Key statistics for this form, keyed by Me.ToString. They are filled by the key handlers and
    ''' saved when the form closes.
    ''' </summary>
    Dim stats As New stats.classStatsForm(Me.ToString)

  ''' <summary>
  ''' Form-level graphics used to redraw the menu outside Paint, after button clicks and in
  ''' menuactions. Load replaces it each time the form is shown.
  ''' </summary>
  Dim g As Drawing.Graphics = Me.CreateGraphics

  ''' <summary>
  ''' Idle timer set up at Load and kicked on every key or button press. Its tick runs
  ''' actionIdleExit and then menuactions.
  ''' </summary>
  Private WithEvents timerIdleExit As New Timer
  ''' <summary>
  ''' When True, the next KeyUp only clears this flag and performs no action.
  ''' </summary>
  Public buttonheld As Boolean
#End Region


#Region "Form"

    ''' <summary>
    ''' The backups must be taken before setuptext, because setuptext and menuupdate only read the
    ''' settings, while menuactions later compares against these snapshots.
    ''' </summary>
    Private Sub MenuSetupMethodSettings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    g.Dispose()
    g = Me.CreateGraphics   'a shown-again form has a new window
    ' Places the four soft buttons, the title and the header box in the standard layout before
    ' colours and texts are applied.
    globals.layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)
    Me.BackColor = globals.backgroundcolour

    Me.backupusemethods = globals.methods.usemethods
    Me.backuphidenom = globals.methods.hidenom

    ' Passing True lets presetmenu initialise menu 16. setuptext then overwrites the title and
    ' runs menuupdate so the flags match the current settings.
    Me.setuptext(True)

    colourandconnect.screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, Me.labTitle, True, False)
    Me.timerUpdateHeader.Enabled = True

    ' Starts idle-exit handling for this menu with argument 0.
    globals.menus.setupIdleExit(timerIdleExit, 0)
  End Sub

  ''' <summary>
  ''' used to refresh the texts and statuses of the menu
  ''' </summary>
  ''' <remarks></remarks>
  Sub menuupdate()

    ' Any nonzero usemethods enables the three dependent items by clearing only the disabled bit
    ' with And Not; zero sets that bit with Or. Other flag bits, such as canchange, stay untouched
    ' in both cases.
    If globals.methods.usemethods Then
      ' enable hidenominal / selectmeth / printmethodlist
      globals.menus.item(MenuSetupMethodItembindices.hidenom).flags = _
        globals.menus.item(MenuSetupMethodItembindices.hidenom).flags And Not classmenu.menuflags.disabled
      globals.menus.item(MenuSetupMethodItembindices.selectmeth).flags = _
        globals.menus.item(MenuSetupMethodItembindices.selectmeth).flags And Not classmenu.menuflags.disabled
      globals.menus.item(MenuSetupMethodItembindices.printmethodlist).flags = _
        globals.menus.item(MenuSetupMethodItembindices.printmethodlist).flags And Not classmenu.menuflags.disabled
    Else
      ' disable hidenominal / selectmeth / printmethodlist
      globals.menus.item(MenuSetupMethodItembindices.hidenom).flags = _
        globals.menus.item(MenuSetupMethodItembindices.hidenom).flags Or classmenu.menuflags.disabled
      globals.menus.item(MenuSetupMethodItembindices.selectmeth).flags = _
        globals.menus.item(MenuSetupMethodItembindices.selectmeth).flags Or classmenu.menuflags.disabled
      globals.menus.item(MenuSetupMethodItembindices.printmethodlist).flags = _
        globals.menus.item(MenuSetupMethodItembindices.printmethodlist).flags Or classmenu.menuflags.disabled
    End If

    ' The printer item is hidden when recording is off, set to onewhendisplayed, or has no
    ' printer. Setting count to that item's own index leaves it just past the visible range: if
    ' printmethodlist were index 3, count 3 hides it and count 4 shows it.
    If globals.config.record.mode = globals.enumrecordingmode.off Or globals.config.record.mode = globals.enumrecordingmode.onewhendisplayed Or _
                globals.config.record.printer = globals.enumprinttype.none Then ' can hide "send to printer"
      globals.menus.count = MenuSetupMethodItembindices.printmethodlist
    Else  ' show "send to printer"
      globals.menus.count = MenuSetupMethodItembindices.printmethodlist + 1
    End If

    ' update value and textvalue
    globals.menus.item(MenuSetupMethodItembindices.usemethods).value = globals.lang.values(2 + globals.methods.usemethods)
    ' Setting values 0 and 1 pick language texts 2 and 3. selectmeth below uses offset 64 instead,
    ' so 0 and 1 give texts 64 and 65.
    globals.menus.item(MenuSetupMethodItembindices.hidenom).value = globals.lang.values(2 + globals.methods.hidenom)
    globals.menus.item(MenuSetupMethodItembindices.selectmeth).value = globals.lang.values(64 + globals.methods.selectmeth)

  End Sub

  ''' <summary>
  ''' implements menusystem for the method settings
  ''' </summary>
  ''' <remarks></remarks>
  Sub menuactions()

    ' Both timers are stopped while the action runs. They are restarted only in the non-quit
    ' branch at the end, so a quitting form leaves them off.
    Me.timerUpdateHeader.Enabled = False
    Me.timerIdleExit.Enabled = False

    ' A disabled item ignores select and left/right. In that case the action is not cleared, so
    ' the quit check below still sees the original action bits.
    If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then  ' if slected item is disabled it should not change values !
      If (globals.menus.action And classmenu.menuaction.selected) Then
        Select Case globals.menus.curpos
          Case MenuSetupMethodItembindices.usemethods
            ' autolist receives the setting itself together with the item name and the same text
            ' offset menuupdate uses (2 or 64).
            globals.alist.autolist(globals.methods.usemethods, globals.menus.item(globals.menus.curpos).name, 2, 2)
          Case MenuSetupMethodItembindices.hidenom
            globals.alist.autolist(globals.methods.hidenom, globals.menus.item(globals.menus.curpos).name, 2, 2)
          Case MenuSetupMethodItembindices.selectmeth 'reaches "SelectMethod"
            globals.alist.autolist(globals.methods.selectmeth, globals.menus.item(globals.menus.curpos).name, 64, 2)
          Case MenuSetupMethodItembindices.printmethodlist
            ' Printing uses a fresh Graphics for its popup rather than the form-level g.
            printmethodlist(Me.CreateGraphics)
        End Select
        ' Refreshing after the change keeps the dependent items' enable state in step with a new
        ' usemethods value. Clearing the action means the quit test below only fires through
        ' quittomeasurementdisplay.
        Me.menuupdate()
        globals.menus.action = classmenu.menuaction.none
      ElseIf (globals.menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
        Select Case globals.menus.curpos
          Case MenuSetupMethodItembindices.usemethods
            ' Left and right step each setting within 0 to 1, including selectmeth, whose texts
            ' start at 64.
            globals.togglesetting(globals.methods.usemethods, 0, 1, globals.menus.action)
          Case MenuSetupMethodItembindices.hidenom
            globals.togglesetting(globals.methods.hidenom, 0, 1, globals.menus.action)
          Case MenuSetupMethodItembindices.selectmeth 'reaches "SelectMethod"
            globals.togglesetting(globals.methods.selectmeth, 0, 1, globals.menus.action)
        End Select
        Me.menuupdate()
        globals.menus.action = classmenu.menuaction.none
      End If
    End If

    ' Quit can come from the quit action bit (soft button A, Esc or the idle tick) or from the
    ' global request to return to the measurement display.
    If (globals.menus.action And classmenu.menuaction.quit) <> 0 Or globals.menus.quittomeasurementdisplay Then

      ' check if all needed information is ok, or correct
      If Not globals.validateselectedmethod() Then
        ' If the selected method fails validation, it is replaced by the default and the sensor
        ' buffer timers are cleared so no stale readings carry over.
        globals.setupdefaultselectedmethod()
        polsensor.pol.clearbuffertimers()
      End If

      ' Switching methods from on to off rebuilds the zero and span methods. An applcorrection
      ' value of 2 is then reset to 0 and written back to the config.
      If globals.methods.usemethods = 0 And backupusemethods <> 0 Then
        ' setup both gasmenus for ZERO and SPAN
        globals.setupzerospanmethods()
        If globals.config.read.applcorrection = 2 Then
          globals.config.read.applcorrection = 0
          globals.config.read.save()
        End If
      ElseIf globals.methods.usemethods <> 0 And backupusemethods = 0 Then
        ' previous setting of allowed changes to the method file are different from the values in config
        ' presumably changed hidenom
        ' - overwrite stdgases since methods are stored in both instances.
        ' - normalccycling.measurereading will update the config with the values from
        '   stdgases or with all from settings
        Dim bstore As Boolean = False

        ' Switching methods from off to on checks items(0). If its scale is found beyond index 1,
        ' for example at index 3, items(1) gets the name of scale 0. The tc check below works the
        ' same way with a limit of 2, using tc 2.
        If globals.scales.findindex(globals.methods.items(0).scale, True) > 1 Then
          globals.methods.items(1).scale = globals.scales.items(0).name
          bstore = True
        End If
        If globals.tcs.findindex(globals.methods.items(0).tc, True) > 2 Then
          globals.methods.items(1).tc = globals.tcs.items(2).name
          bstore = True
        End If

        ' items(1) is saved only when one of the two checks changed it.
        If bstore Then globals.methods.items(1).save(False)
      End If
      ' The method settings are written to the database on every quit, whether or not anything
      ' changed.
      globals.methods.savesettingstodatabase()

      ' Setting DialogResult closes the modal form. Cancel is used on every quit path.
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Else
      ' When not quitting, the header and menu are redrawn and both timers are restarted.
      colourandconnect.screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, Me.labTitle, True, False)
      globals.menus.drawmenu(Me.g)
      Me.timerUpdateHeader.Enabled = True
      globals.menus.kickIdleExit(timerIdleExit)
    End If
  End Sub


  ''' <summary>
  ''' sets up the menu texts of the method settings menu
  ''' </summary>
  ''' <remarks>
  ''' 
  ''' </remarks>
  Sub setuptext(Optional ByVal init As Boolean = False)
    ' Loads the default texts and items for menu 16. The title label is then restyled and given
    ' the menu title.
    globals.menus.presetmenu(presetmenuindex, labTitle, init)

    '                                    at end, overwrite default texts with specific ones
    ' title, frmOBDAREX_MenuMethod  
    Me.labTitle.Font = globals.stdfont
    Me.labTitle.Text = globals.menus.title

    menuupdate()
  End Sub
#End Region

#Region "Keys"
  ''' <summary>
  ''' Menu_KeyPress may set globals.menus.action. menuactions runs only when it is nonzero.
  ''' </summary>
  Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
    'record key & release, no other action possible.
    Me.stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

    ' if idle, get out of idle
    globals.menus.kickIdleExit(timerIdleExit)

    ' do whatever we can do
    globals.menus.Menu_KeyPress(sender, e)

    If globals.menus.action Then
      menuactions()
    End If
  End Sub

  ''' <summary>
  ''' KeyDown only shows the pressed state of the matching soft button. The action itself fires on
  ''' KeyUp, so a held key acts once on release.
  ''' </summary>
  Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    ' if idle, get out of idle
    globals.menus.kickIdleExit(timerIdleExit)

    ' trap keydown for held key functions
    Select Case e.KeyCode
      Case 112, 27 'Keys.F1 'etLess 'ESC
        Me.picboxSoftA_MouseDown(sender, Nothing)
      Case 113, 38 'Keys.F2 'Keys.Up
        Me.picboxSoftB_MouseDown(sender, Nothing)
      Case 114, 40 'Keys.F3 'Keys.Down
        Me.picboxSoftC_MouseDown(sender, Nothing)
      Case 115, 13 'Keys.F4 'etMore 'Enter
        Me.picboxSoftD_MouseDown(sender, Nothing)
    End Select
  End Sub

  ''' <summary>
  ''' KeyUp goes through the button MouseUp handlers, which recolour the button and call the Click
  ''' handlers with a Nothing event argument.
  ''' </summary>
  Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp
    ' if button has been held, then don't trigger action
    If Not Me.buttonheld Then
      Me.stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

      Select Case e.KeyCode
        Case 112, 27 'Keys.F1 'etLess 'ESC
          Me.picboxSoftA_MouseUp(sender, Nothing)
        Case 113, 38 'Keys.F2 'Keys.Up
          Me.picboxSoftB_MouseUp(sender, Nothing)
        Case 114, 40 'Keys.F3 'Keys.Down
          Me.picboxSoftC_MouseUp(sender, Nothing)
        Case 115, 13 'Keys.F4 'etMore 'Enter
          Me.picboxSoftD_MouseUp(sender, Nothing)

        Case 37 'Keys.Left
          ' Left and right act only on items flagged canchange. Other items ignore these keys
          ' without running menuactions.
          If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.canchange) <> 0 Then
            globals.menus.action = classmenu.menuaction.left
            menuactions()
          End If
        Case 39 'Keys.Right
          If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.canchange) <> 0 Then
            globals.menus.action = classmenu.menuaction.right
            menuactions()
          End If
      End Select
    Else
      ' A held button skips this release and re-arms normal handling for the next key.
      Me.buttonheld = False
    End If
  End Sub

  Private Sub MenuSetupMethodSettings_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    e.Graphics.Clear(Me.BackColor)

    ' Draws the frame first and the menu over it, on a background cleared to the form colour.
    globals.drawmenuframe(e.Graphics, True)
    globals.menus.drawmenu(e.Graphics)
  End Sub

  ''' <summary>
  ''' Persists the key statistics collected during this session when the form closes.
  ''' </summary>
  Private Sub menu_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
    Me.stats.save()
  End Sub

  'OK-6.2 button processing
  Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Soft button A always requests quit, which saves and closes through menuactions.
    globals.menus.action = classmenu.menuaction.quit
    menuactions()
  End Sub

  'OK-6.2 button processing
  Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As EventArgs)
    globals.menus.kickIdleExit(timerIdleExit)
    ' Moving the cursor only redraws the menu. Settings and timers are left as they are.
    globals.menus.Menu_Up()
    globals.menus.drawmenu(Me.g)
  End Sub

  'OK-6.2 button processing
  Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As EventArgs)
    globals.menus.kickIdleExit(timerIdleExit)
    globals.menus.Menu_Down()
    globals.menus.drawmenu(Me.g)
  End Sub

  'OK-6.2 button processing
  Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Soft button D selects the current item; disabled items are skipped in menuactions.
    globals.menus.action = classmenu.menuaction.selected
    menuactions()
  End Sub

  'OK-6.2 SoftA button
  Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
    ' Pressing only kicks the idle timer and colours the button; the action happens on release.
    globals.menus.kickIdleExit(timerIdleExit)
    picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
  End Sub
  'OK-6.2 SoftA button
  Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
    picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
    ' Click runs after the colour is restored, so any popup or close it causes starts from the
    ' released look.
    picboxSoftA_Click(sender, e)
  End Sub
  'OK-6.1 softkey picboxSoftA
  Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
    ' The label comes from keyrefs 1; B, C and D use keyrefs 6, 7 and 8.
    globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, _
              globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
  End Sub


  'OK-6.2 SoftB button
  Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
    globals.menus.kickIdleExit(timerIdleExit)
    picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
  End Sub
  'OK-6.2 SoftB button
  Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
    picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
    picboxSoftB_Click(sender, e)
  End Sub
  'OK-6.1 softkey picboxSoftB
  Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    globals.drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, _
              globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
  End Sub


  'OK-6.2 SoftC button
  Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
    globals.menus.kickIdleExit(timerIdleExit)
    picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
  End Sub
  'OK-6.2 SoftC button
  Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
    picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
    picboxSoftC_Click(sender, e)
  End Sub
  'OK-6.1 softkey picboxSoftC
  Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    globals.drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, _
              globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
  End Sub


  'OK-6.2 SoftD button
  Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
    globals.menus.kickIdleExit(timerIdleExit)
    picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
  End Sub
  'OK-6.2 SoftD button
  Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
    picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
    picboxSoftD_Click(sender, e)
  End Sub
  'OK-6.1 picboxSoftD
  Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    globals.drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, _
              globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
  End Sub


#End Region

#Region "Timer Events"
  Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
    ' Each tick redraws the header with the current title and reassigns the image so the box
    ' repaints.
    colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
    picboxHeaderInfo.Image = headerbitmap
  End Sub

  Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
    ' actionIdleExit runs first so menuactions handles whatever action or quit state it leaves
    ' behind.
    globals.menus.actionIdleExit()

    menuactions()
  End Sub
#End Region

#Region "printer"

  ''' <summary>
  ''' - print the method list
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub printmethodlist(ByRef g As Graphics)
    Dim strbuilder As New System.Text.StringBuilder
    Dim datnow As Date = Now

    Dim success As Boolean = True
    ' A popup is drawn on the passed Graphics before output starts, for both the PDF and printer
    ' paths.
    globals.DrawPopupMessage(g, globals.lang.dialogsmulti(243, 245), globals.stdfont, "")

      ' PDF output is a file named from the serial number, a yyMMdd_HHmmss timestamp and
      ' _MethodList.pdf. Its 16-byte MD5 is logged only when the hash file was written.
      If globals.config.record.printer = globals.enumprinttype.pdf Then
          ' pdf can only output a file
          Dim filename As String = globals.instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_MethodList.pdf"
      success = colourandconnect.pdfoutput.outputmethodlist(filename)
      If success Then
        Dim md5hash(15) As Byte
        If globals.Md5HashCalcAndWriteFile(colourandconnect.pdfoutput.path & filename, md5hash) Then
          globals.syslog.add(classsyslog.types.pdf, "Method List created (File " & filename & ", MD5 " & globals.Md5HashFormat(md5hash) & ")")
        End If
      End If
    Else ' send to printer
      ' If the connection cannot be opened, success is set to False and the confirmation popup is
      ' skipped.
      If colourandconnect.openprinterconnection(0, Nothing) Then 'open connection with serial port or clipboard
        ' print Header
        globals.sendstringtoprinter(" \r\n", 255)
        globals.sendstringtoprinter("Method List\r\n", 255)
        globals.sendstringtoprinter("------------------------\r\n", 255)
        ' The header line uses only the first six characters of the model name.
        strbuilder.AppendFormat("{0} Serial No {1}\r\n", globals.instrument.model.Substring(0, 6), globals.instrument.serialno)

        globals.sendstringtoprinter(strbuilder.ToString, globals.config.record.printer)
        strbuilder.Length = 0
        ' The date uses the configured date format and the time is always HH:mm.
        Dim strdate As String = datnow.ToString(globals.config.datetime.currentdateformat()) & " " & datnow.ToString("HH:mm")
        strbuilder.AppendFormat("Printed {0}\r\n\r\n", strdate)
        globals.sendstringtoprinter(strbuilder.ToString, 255)
        strbuilder.Length = 0


        ' print briefly the list
        globals.sendstringtoprinter("No. Name\r\n", 255)
        globals.sendstringtoprinter("--- --------------------\r\n", 255)
        ' With hidenom 0, every item prints, numbered from 001. Otherwise the first two items are
        ' skipped and the rest renumbered, so items(2) prints as 001 and items(5) as 004.
        If globals.methods.hidenom = 0 Then
          For i As Integer = 0 To globals.methods.items.Count - 1
            strbuilder.AppendFormat("{0:000} {1}\r\n", i + 1, globals.methods.items(i).name)
            globals.sendstringtoprinter(strbuilder.ToString, 255)
            strbuilder.Length = 0
          Next
        Else
          For i As Integer = 2 To globals.methods.items.Count - 1
            strbuilder.AppendFormat("{0:000} {1}\r\n", i - 1, globals.methods.items(i).name)
            globals.sendstringtoprinter(strbuilder.ToString, 255)
            strbuilder.Length = 0
          Next
        End If
        globals.sendstringtoprinter("\r\n\r\n", 255)
        ' The Zebra case adds nothing; other printers get one extra blank line before the form
        ' feed.
        If globals.config.service.usezebraprinter Then
        Else
          globals.sendstringtoprinter("\r\n", 255)
        End If

        'raise form feed
        globals.sendformfeedtoprinter(globals.config.record.printer)

        'close connection with serial port or clipboard
        colourandconnect.closeprinterconnection(globals.config.record.printer)
      Else  ' openprinterconnection
        success = False
      End If
    End If

    ' The confirmation dialog appears only when the PDF or printer output succeeded.
    If success Then
      ' back to position when asked to print 
      globals.msgpopup.showdialog(globals.menus.title, globals.lang.dialogs(431), globals.lang.keyrefsmuli(1, 0, 0, 16), 2, False, False, False, False, False, False, False)
    End If

  End Sub
#End Region

  Private Sub MenuSetupMethodSettings_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
    Me.stats.save()
  End Sub
End Class
