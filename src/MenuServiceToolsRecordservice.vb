Imports ADP400.colourandconnect

Imports O2S.Components.PDF4NET.PDFGraphics
Imports O2S.Components.PDF4NET.Geometry
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Permissions

Public Class MenuServiceToolsRecordservice
  ''' <summary>
  ''' Off-screen buffer that drawHeader repaints on every timer tick; the same bitmap is handed to
  ''' picboxHeaderInfo each time rather than a new one being created.
  ''' </summary>
  Dim headerbitmap As New Bitmap(480, globals.headerheight)

  ''' <summary>
  ''' Working copy of the service being entered. It only reaches globals.maintenance when "Record
  ''' This Service/Inspection" copies it into lastservice and saves it.
  ''' </summary>
  Public newserviceevent As New classMaintenance.classServiceInspection.classEvent

#Region "Initialisation"
  Private Sub MenuServiceToolsRecordservice_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
    Me.BackColor = globals.backgroundcolour

    ' When the last recorded service was by an engineer of public authorisation, that engineer's
    ' name, company and contact are carried over as defaults. Otherwise the fields start as "-",
    ' so details from a validated engineer are never reused without a fresh USB validation.
    If globals.maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic Then
      newserviceevent = New classMaintenance.classServiceInspection.classEvent(Now, globals.maintenance.serviceinspection.lastservice.engineer, classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic, globals.maintenance.serviceinspection.lastservice.engineercompany, globals.maintenance.serviceinspection.lastservice.engineercontact, "None")
    Else
      newserviceevent = New classMaintenance.classServiceInspection.classEvent(Now, "-", classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic, "-", "-", "-")
    End If

    ' The menu items must exist before the header and the menu are drawn.
    setuptext(True)
    ' Draws the header at once instead of waiting for the first timer tick, so the title shows as
    ' soon as the form appears.
    timerUpdateHeader_Tick(sender, e)
    timerUpdateHeader.Enabled = True
  End Sub
#End Region

#Region "Menu and Action Definitions"
  ''' <summary>
  ''' Copies the working event into the shared menu's value column. Items 4 and 5 are actions and
  ''' show no value. Item 6 shows the currently chosen service interval.
  ''' </summary>
  Sub menuupdate()
    globals.menus.item(0).value = newserviceevent.engineer
    globals.menus.item(1).value = newserviceevent.engineercompany
    globals.menus.item(2).value = newserviceevent.engineercontact
    globals.menus.item(3).value = newserviceevent.reportno
    globals.menus.item(6).value = globals.maintenance.serviceinspection.recommendedfrequencystring(99, False).ToLower
  End Sub
  ''' <summary>
  ''' Central handler run after a key or softkey has set globals.menus.action. It performs the
  ''' selected item's action, handles quit with its confirmation, and otherwise rebuilds and redraws
  ''' the menu.
  ''' </summary>
  Public Sub menuactions()
    Dim dma As Boolean = False
    Dim savedmenu As New classmenu
    ' The header timer is stopped while dialogs are open and is re-enabled only on the redraw path
    ' at the end.
    timerUpdateHeader.Enabled = False
    ' Snapshot of the shared menu state. It is restored before redrawing, so anything the dialogs
    ' below leave in globals.menus is replaced by this screen's state.
    globals.menus.backupto(savedmenu)


    '####################################################################
    ' Do the action - if you get to here...
    If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuitemflags.notnavigable) = 0 Then 'is it navigable?
      If (globals.menus.action And classmenu.menuaction.selected) Then
        globals.alphain.title = globals.menus.title
        globals.alphain.caption = globals.menus.item(globals.menus.curpos).name
        globals.alphain.note = ""
        globals.alphain.allowcase = True
        ' Every text field on this screen is limited to 24 characters in the entry dialog.
        globals.alphain.maxtextlen = 24
        Select Case globals.menus.curpos
          Case 0 'Name
            globals.alphain.text = newserviceevent.engineer
            globals.alphain.showdialog()
            If globals.alphain.action = classalphain.alphainaction.enter Then
              newserviceevent.engineer = globals.alphain.text
              ' Editing the name by hand drops the authorisation back to public, so a higher level
              ' set by USB validation only survives while the validated details are unchanged.
              newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
            End If
          Case 1 'Company
            globals.alphain.text = newserviceevent.engineercompany
            globals.alphain.showdialog()
            If globals.alphain.action = classalphain.alphainaction.enter Then
              newserviceevent.engineercompany = globals.alphain.text
              ' Same demotion as for the name: a hand-edited company can no longer count as
              ' validated.
              newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
            End If
          Case 2 'Contact Detail
            globals.alphain.text = newserviceevent.engineercontact
            globals.alphain.showdialog()
            If globals.alphain.action = classalphain.alphainaction.enter Then
              newserviceevent.engineercontact = globals.alphain.text
              ' Same demotion for hand-edited contact details.
              newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
            End If
          Case 3 'Report Number
            globals.alphain.text = newserviceevent.reportno
            globals.alphain.showdialog()
            If globals.alphain.action = classalphain.alphainaction.enter Then
              ' The report number does not affect authorisation, so editing it keeps any level set
              ' by USB validation.
              newserviceevent.reportno = globals.alphain.text
            End If
          Case 4 'Validate Engineer By USB
            ' On failure newserviceevent is left as it was. On success the validated details
            ' appear on the next menuupdate.
            If validateengineerbyusb() = False Then
              globals.msgpopup.showdialog(globals.lang.dialogs(9), "Unable to load Service Engineer Authorisation file.", "Quit,,,", 2, False, False, False, False, False, False, False)
            End If
          Case 5 'Record This Service/Inspection
            ' Commits the working event into the shared maintenance record and saves it. Setting
            ' quit with dma True below skips the "not recorded" confirmation.
            globals.maintenance.serviceinspection.lastservice.Copy(newserviceevent)
            globals.maintenance.serviceinspection.lastservice.save()
            globals.menus.action = classmenu.menuaction.quit
            dma = True
          Case 6
            ' Eight interval choices, indices 0 to 7, are offered as lowercase strings.
            Dim s(7) As String
            Dim index As Int32 = 0
            For i As Byte = 0 To 7
              s(i) = globals.maintenance.serviceinspection.recommendedfrequencystring(i, False).ToLower
            Next
            ' The current interval is passed as the initial selection and is read back after the
            ' list closes. It is stored only if an entry was selected; it is written out by
            ' save_recommendedfrequency when the screen quits.
            index = globals.maintenance.serviceinspection.recommendedfrequency
            globals.alist.autolistfromarray(index, "Service Interval", s, False)
            If globals.alist.action = classalist.actionresult.selected Then
              globals.maintenance.serviceinspection.recommendedfrequency = index
            End If

        End Select
        ' Case entry is switched back off so later users of the shared alphain dialog are not
        ' affected.
        globals.alphain.allowcase = False
      ElseIf globals.menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then
        Dim curtotargetrestorepos As Int32 = globals.menus.curpos
        globals.menus.action = classmenu.menuaction.none
      End If
    End If
    '####################################################################

    If (globals.menus.action And classmenu.menuaction.dma) Then
      'do nothing - action has already been taken.
    ElseIf (globals.menus.action And classmenu.menuaction.quit) Then
      Dim doquit As Boolean = True
      If dma = False Then
        ' Quitting without recording asks for confirmation. Any result other than 4 cancels the
        ' quit and clears the action, so the code falls through to the redraw.
        If globals.msgpopup.showdialog(globals.lang.dialogs(9), "Are you sure you want to quit? This service will not be recorded!", "Quit,,Yes,No", 2, False, False, False, False, False, False, False) <> 4 Then
          doquit = False
          globals.menus.action = classmenu.menuaction.none
        End If
      End If
      If doquit Then
        ' The service interval is saved on every quit, whether or not a service was recorded.
        globals.maintenance.serviceinspection.save_recommendedfrequency()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
      End If
    End If


    'update screen (unless about to exit menu)
    If globals.menus.action = classmenu.menuaction.quit Then Return

    globals.menus.restorefrom(savedmenu)

    '#### reset text, reset menu functions
    setuptext()

    '#### update header and display new menu

    menuupdate()


    timerUpdateHeader_Tick(New Object, New System.EventArgs)

    Dim g As Graphics = Me.CreateGraphics
    globals.menus.drawmenu(g)
    g.Dispose()

    timerUpdateHeader.Enabled = True
  End Sub


#Region "Setuptext"
  ''' <summary>
  ''' Defines the seven fixed menu items and the title, then fills their values. It is run again
  ''' after every action so the shared menu matches this screen.
  ''' </summary>
  Sub setuptext(Optional ByVal init As Boolean = False)
    globals.menus.title = "Record Service"
    globals.menus.item(0).setup("Name", 1, "")
    globals.menus.item(1).setup("Company", 1, "")
    globals.menus.item(2).setup("Contact Details", 1, "")
    globals.menus.item(3).setup("Report No", 1, "")
    globals.menus.item(4).setup("Validate Engineer by USB", 0, "")
    globals.menus.item(5).setup("Record This Service/Inspection", 0, "")
    globals.menus.item(6).setup("Service Interval", 1, "")
    globals.menus.count = 7

    labTitle.Font = stdfont
    labTitle.Text = globals.menus.title

    menuupdate()
  End Sub
#End Region
#End Region

#Region "Keydown and keyup handlers"
  ''' <summary>
  ''' The shared menu interprets the key press and sets its action. The handler only runs when the
  ''' menu reports something other than none.
  ''' </summary>
  Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

    globals.menus.Menu_KeyPress(sender, e)

    If globals.menus.action <> classmenu.menuaction.none Then
      menuactions()
    End If
  End Sub

  ''' <summary>
  ''' When True, the next key-up is swallowed and the flag is cleared, so no click fires for that
  ''' key.
  ''' </summary>
  Public buttonheld As Boolean

  ''' <summary>
  ''' Maps keyboard keys onto the four softkeys. Key-down only changes the button colour; the action
  ''' fires on key-up.
  ''' </summary>
  Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    Dim m As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

    Select Case e.KeyCode
      Case Keys.F1, Keys.Escape
        picboxSoftA_MouseDown(sender, m)
      Case Keys.F2, Keys.Up
        picboxSoftB_MouseDown(sender, m)
      Case Keys.F3, Keys.Down
        picboxSoftC_MouseDown(sender, m)
      Case Keys.F4, Keys.Enter
        picboxSoftD_MouseDown(sender, m)
    End Select
  End Sub
  Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
    Dim m As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
    If buttonheld = False Then
      Select Case e.KeyCode
        Case Keys.F1, Keys.Escape
          picboxSoftA_MouseUp(sender, m)
        Case Keys.F2, Keys.Up
          picboxSoftB_MouseUp(sender, m)
        Case Keys.F3, Keys.Down
          picboxSoftC_MouseUp(sender, m)
        Case Keys.F4, Keys.Enter
          picboxSoftD_MouseUp(sender, m)
        Case Keys.Left
          ' Left and right only act on items flagged numeric; on other items these keys are
          ' ignored.
          If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuitemflags.numeric) Then
            globals.menus.action = classmenu.menuaction.left
            menuactions()
          End If

        Case Keys.Right
          If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuitemflags.numeric) Then
            globals.menus.action = classmenu.menuaction.right
            menuactions()
          End If
      End Select
    Else
      buttonheld = False
    End If
  End Sub
#End Region

#Region "Softkey click definitions"
  Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    globals.menus.action = classmenu.menuaction.quit
    menuactions()
  End Sub
  Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    globals.menus.Menu_Up()

    Dim g As Graphics = Me.CreateGraphics
    globals.menus.drawmenu(g)
    g.Dispose()
  End Sub
  Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    globals.menus.Menu_Down()

    Dim g As Graphics = Me.CreateGraphics
    globals.menus.drawmenu(g)
    g.Dispose()
  End Sub
  Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    globals.menus.action = classmenu.menuaction.selected
    menuactions()
  End Sub

#End Region

#Region "Softkey A"
  Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
    picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
  End Sub
  ''' <summary>
  ''' Releasing the button restores its colour and then performs the click. This is the route used
  ''' by both mouse and keyboard.
  ''' </summary>
  Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
    picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
    picboxSoftA_Click(sender, e)
  End Sub
  Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
    drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub
#End Region
#Region "Softkey B"
  Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
    picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
  End Sub
  Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
    picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
    picboxSoftB_Click(sender, e)
  End Sub
  Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub
#End Region
#Region "Softkey C"
  Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
    picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
  End Sub
  Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
    picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
    picboxSoftC_Click(sender, e)
  End Sub
  Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub
#End Region
#Region "Softkey D"
  Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
    picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
  End Sub
  Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
    picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
    picboxSoftD_Click(sender, e)
  End Sub
  Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub
#End Region

#Region "Form Display / Update"

  Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
    drawHeader(headerbitmap, labTitle.Text, False, False)
    picboxHeaderInfo.Image = headerbitmap
  End Sub


  ''' <summary>
  ''' Full repaint: clears to the background colour, draws the frame, then draws the menu from the
  ''' shared globals.menus state.
  ''' </summary>
  Private Sub MenuServiceToolsRecordservice_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    e.Graphics.Clear(Me.BackColor)
    drawmenuframe(e.Graphics, True)
    globals.menus.drawmenu(e.Graphics)
  End Sub

#End Region


#Region "Validate engineer by USB"
  ''' <summary>
  ''' Returns True only if exactly one USB disk is present, a .sea file on it is chosen, the file
  ''' decrypts, and its MD5 checksum matches. Only then are the engineer details and authorisation
  ''' written into newserviceevent.
  ''' </summary>
  Function validateengineerbyusb() As Boolean
    Dim validatepath As String = ""
    Dim validatefilepath As String = ""
    Dim success As Boolean = True

    If usbdisk.noofusbdisks(True) = 1 Then 'true if: 1 usb disk connected 
    Else : success = False
    End If

#Region "Find file to open"
    ' singleusbdiskname supplies the disk's root path through validatepath.
    If success Then If usbdisk.singleusbdiskname(validatepath) = False Then success = False
    Dim files() As System.IO.FileInfo = Nothing
    If success Then
      Dim validatedirectoryinfo As New System.IO.DirectoryInfo(validatepath)
      Try
        files = validatedirectoryinfo.GetFiles("*.sea")
      Catch ex As Exception
        success = False
      End Try
    End If

    If success Then
      Dim no As Int32 = 0
      ' With several .sea files the user picks one by name without extension. Cancelling the list
      ' fails the validation, and a disk with no .sea file fails too.
      If files.Length > 1 Then
        Dim s(files.Length - 1) As String
        For r As Int32 = 0 To files.Length - 1
          s(r) = System.IO.Path.GetFileNameWithoutExtension(files(r).FullName)
        Next
        globals.alist.autolistfromarray(no, "Select File...", s, False)
        If globals.alist.action = classalist.actionresult.selected Then
          validatefilepath = files(no).FullName
        Else : success = False
        End If
      ElseIf files.Length = 1 Then
        validatefilepath = files(0).FullName
      Else : success = False
      End If
    End If
#End Region

#Region "Decrypt File and extract info"
    If success Then
      Dim validatetext As String = ""
      Dim checksum As String = ""
      Dim calchash As String = ""
      Dim fs2 As FileStream = Nothing
      Try
        fs2 = New FileStream(validatefilepath, FileMode.Open, FileAccess.Read)
        Dim des2 As New System.Security.Cryptography.DESCryptoServiceProvider()
        ' DES needs an 8-byte key and IV, so each string must give exactly 8 ASCII bytes. The
        ' files must have been encrypted with the same key and IV.
        des2.Key = System.Text.ASCIIEncoding.ASCII.GetBytes("KEY_HERE") 'used to encrypt
        des2.IV = System.Text.ASCIIEncoding.ASCII.GetBytes("IV__HERE") 'used to encrypt
        Dim decryptstr As New System.Security.Cryptography.CryptoStream(fs2, des2.CreateDecryptor(), Security.Cryptography.CryptoStreamMode.Read)
        ' Decrypted content may be at most 1025 bytes. A longer file writes past buf, the
        ' exception is caught, and validation fails.
        Dim buflen As Int32 = 1025
        Dim buf(buflen - 1) As Byte
        Dim eof As Boolean = False
        Dim n As Int32 = 0
        Dim ch As Int32 = 0
        Do
          ' Reads one byte at a time until ReadByte returns -1. The end-of-stream pass still
          ' increments n, so after k bytes n is k+1.
          ch = decryptstr.ReadByte
          If ch <> -1 Then buf(n) = ch Else eof = True
          n = n + 1
        Loop While eof = False
        ' Trims buf to the k bytes actually read, for example 100 bytes gives n=101 and buf(99).
        ' An empty file gives an empty array and fails the length test below.
        ReDim Preserve buf(n - 2)
        validatetext = System.Text.ASCIIEncoding.ASCII.GetString(buf, 0, buf.Length)
      Catch ex As Exception
        success = False
      Finally
        If fs2 IsNot Nothing Then fs2.Close()
      End Try
      ' Expected layout: "[checksum=" (10 characters), a 32-character checksum, "]" at index 42,
      ' two more characters, and then the body from index 45. The checksum is the MD5 of that
      ' body.
      If success Then If validatetext.Length < 80 Then success = False
      If success Then
        If validatetext.Substring(0, 10) <> "[checksum=" Then success = False
      End If
      If success Then
        If validatetext.Substring(32 + 10, 1) = "]" Then
          checksum = validatetext.Substring("[checksum=".Length, 32)
          calchash = validatetext.Substring(32 + 2 + 10 + 1)
        End If
      End If
      If success Then
        ' The body is hashed with globals.Md5HashGet and compared to the stored checksum as a
        ' plain string, so the comparison depends on both using the same text format.
        Dim calchash2 As String = globals.Md5HashGet(calchash)
        If calchash2 <> checksum Then success = False
      End If
      If success Then
        ' Passing vbCrLf to Split narrows it to its first character, a carriage return. Lines
        ' after the first keep a leading line feed in the key part, while the values are trimmed.
        Dim textbit() As String = calchash.Split(vbCrLf)
        Dim temp() As String = textbit(0).Split("=")
        ' Each of the first four lines is read as key=value and only the text after the first "="
        ' is used: name, company, contact, then authorisation level.
        newserviceevent.engineer = temp(1).Trim
        temp = textbit(1).Split("=")
        newserviceevent.engineercompany = temp(1).Trim
        temp = textbit(2).Split("=")
        newserviceevent.engineercontact = temp(1).Trim
        temp = textbit(3).Split("=")
        ' The level is matched case-insensitively against three words. Any other value leaves the
        ' authorisation as it was before validation.
        If temp(1).Trim.ToLower = "public" Then newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
        If temp(1).Trim.ToLower = "authorised" Then newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised
        If temp(1).Trim.ToLower = "official" Then newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official
      End If
    End If
#End Region

    Return success
  End Function
#End Region
End Class
