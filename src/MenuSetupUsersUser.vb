''' <summary>
''' Edits one user account, chosen by userindex, through a four- or five-item soft-key menu covering
''' name, type, PIN, advanced settings and deletion. Load may first offer to reset a locked-out
''' account. It then snapshots the member into backupuser, builds the items with setuptext (which
''' calls menuupdate) and starts the header and idle-exit timers. Key and soft-button events set
''' menus.action and call menuactions, which dispatches on the selected item's name. menuactions
''' then either quits, saving only when the member differs from the snapshot and is not being
''' deleted, or rebuilds and redraws the menu. deleteuser is public and is true once deletion is
''' confirmed.
''' </summary>
Public Class MenuSetupUsersUser

  Private presetmenuindex As Integer

  ''' <summary>
  ''' Once set true, menuactions forces a quit and skips the save. The account is not removed in
  ''' this class.
  ''' </summary>
  Public deleteuser As Boolean  'Set to true if this user should be deleted.

  ''' <summary>
  ''' Snapshot of the member taken at load and compared with different() at quit, so unedited
  ''' accounts are not rewritten.
  ''' </summary>
  Private backupuser As New classusers.classmember
  Public userindex As Integer

  ''' <summary>
  ''' One bitmap is reused by screenchanged and by every header timer tick instead of allocating a
  ''' new one each time.
  ''' </summary>
  Private headerbitmap As New Bitmap(480, globals.headerheight)
  Private stats As New stats.classStatsForm(Me.ToString)

  ''' <summary>
  ''' Created by the field initializer and replaced in Load. It is disposed in menu_Disposed.
  ''' </summary>
  Private g As Graphics = Me.CreateGraphics
  Private WithEvents timerIdleExit As New Timer
  Public buttonheld As Boolean


  'Form Display
  '------------

  Private Sub MenuSetupUsersUser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    g.Dispose()
    g = Me.CreateGraphics   'a shown-again form has a new window
    layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)


    'Check if this account is locked out.
    If users.userlockout > 0 And users.member(userindex).failedlogin >= users.userlockout * 5 And userindex <> 2 Then
      ' The text is used as a composite format string with the member name as argument {0}.
      Dim s As String = lang.dialogsnext(152, 1)

      'Generate a lockout message for this account.
      Dim msg As New Text.StringBuilder
      ' Example: with userlockout 3 the message appears once failedlogin reaches 15.
      msg.AppendFormat(s, users.member(userindex).name)

      ' A result of 4 is the choice the code treats as reset.
      Dim result As Integer = msgpopup.showdialog(lang.dialogs(9), msg.ToString, _
      lang.keyrefsmuli(0, 0, 18, 19), _
      4, False, False, False, False, False, False, False)

      'Clear the failed logins if the user clicked on reset.
      If result = 4 Then
        ' This change is saved here. The backup below is copied after it, so the quit-time
        ' comparison does not count this reset as an edit.
        users.member(userindex).failedlogin = 0
        users.member(userindex).save(False)
      End If


    End If


    presetmenuindex = 28
    BackColor = backgroundcolour
    ' Taken after any lockout reset so the snapshot already holds failedlogin 0.
    users.member(userindex).copycontents(backupuser)

    deleteuser = False

    ' init True clears the menu before items are set up. Only Load passes it.
    setuptext(True)
    screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, labTitle, True, False)

    timerUpdateHeader.Enabled = True

    ' Idle exit starts here. Key and button handlers kick it, and menuactions stops it while it
    ' works.
    menus.setupIdleExit(timerIdleExit, 0)

  End Sub

  ''' <summary>
  ''' Copies the member's name, type and PIN into the item values and sets greying. It runs after
  ''' setuptext has named the items, because setuptext calls it last and menuactions calls it again
  ''' after rebuilding.
  ''' </summary>
  Sub menuupdate()
    menus.item(0).value = users.member(userindex).name
    menus.item(1).value = users.member(userindex).usertype
    menus.item(2).value = users.member(userindex).pin

    If users.protectionlevel < classusers.protectionlevels.administrator Then
      menus.item(2).flags = menus.item(2).flags Or &H1
      ' An empty PIN would show as a blank value, so a placeholder from lang.names(401) is shown
      ' instead.
      If users.member(userindex).pin = "" Then
        menus.item(2).value = "* " & lang.names(401) & " *"
      Else
        menus.item(2).value = users.member(userindex).pin
      End If
    Else
      menus.item(2).flags = 0 'Un-grey.
    End If

    ' Applied after the protection-level branch, so under network authorisation the PIN text and
    ' flags are replaced whatever the level.
    If users.selectiontype = classusers.selectiontypes.networkauthorisation Then
      menus.item(2).value = "* " & lang.names(223).ToLower & " " & lang.names(415).ToLower & " *"
      menus.item(2).flags = &H4 Or &H1
    End If

    ' Item 4 is the Delete entry when setuptext added it.
    If userindex <= 4 Then 'Cannot change Super User name and type
      menus.item(1).flags = menus.item(1).flags Or classmenu.MENUFLAG_GREYED
      menus.item(4).flags = menus.item(4).flags Or classmenu.MENUFLAG_GREYED
    End If

  End Sub

  'Menu Actions - Process activities that have been selected etc.
  '-------------

  Sub menuactions()
    Dim tempOld As New classmenu
    Dim s As String
    Dim i As Integer

    ' Both timers stay off while the modal dialogs below are open. They are turned back on only on
    ' the non-quit path at the end.
    timerUpdateHeader.Enabled = False
    timerIdleExit.Enabled = False

    'Back up menu text in case the user does not accept the new name.
    menus.backupto(tempOld)

    ' Greyed items ignore select and left/right, but a pending quit still reaches the quit
    ' handling below.
    If (menus.item(menus.curpos).flags And classmenu.MENUFLAG_GREYED) = 0 Then

      If (menus.action And classmenu.menuaction.selected) Then
          '- Alter the text remember that menus.curpos holds the index to the currently
          '- selected menu item.

          Select Case menus.item(menus.curpos).name

            ' Cases match the item's current name rather than its position. Item 2 may be named
            ' Reset Pin, Authorise Pin or Reset Failed Logins by setuptext, and each name reaches
            ' its own case.
            Case lang.names(160)
              'Rename Users

              alphain.title = menus.title
              alphain.caption = lang.names(160) & ":"
              alphain.allowcase = False
              alphain.lcase = True
              ' The name must be 5 to 14 characters and is forced to lower case.
              alphain.mintextlen = 5
              alphain.maxtextlen = 14
              alphain.text = users.member(userindex).name
              alphain.showdialog()
              ' alphain is reused by other callers, so the minimum length is cleared to stop it
              ' carrying over.
              alphain.mintextlen = -1

              If alphain.action = classalphain.alphainaction.enter Then
                ' The member's own index is passed with the text. A result of 0 means no clash.
                ' The new name is held in memory and saved at quit through the different() check.
                If users.duplicatename(alphain.text, userindex) = 0 Then
                  syslog.add(classsyslog.types.info, "User " & users.member(userindex).name & " renamed to " & alphain.text & ".")
                  users.member(userindex).name = alphain.text
                Else
                  msgpopup.showdialog(lang.names(160), lang.dialogs(4), _
                  lang.keyrefsmuli(1, 0, 0, 0), 5, False, False, False, False, False, False, False)
                  '"Name already exists"
                End If
              End If

            Case lang.names(395)
              'Set Type.

              s = users.member(userindex).usertype

              ' selectusertype edits the member in place. Comparing with the saved type s logs
              ' only real changes.
              users.selectusertype(users.member(userindex), False)


              If users.member(userindex).usertype <> s Then
                syslog.add(classsyslog.types.info, "User " & users.member(userindex).name & " type changed to " & users.member(userindex).usertype & ".")
              End If

            Case lang.names(59)
              'Reset Pin
              users.changepin(userindex, False)
              ' PIN changes are saved at once rather than waiting for the quit-time comparison.
              users.member(userindex).save(False)

            Case lang.names(414)
              'Authorise Pin
              users.changepin(userindex, False)
              users.member(userindex).save(False)

            Case lang.names(170)
              'Advanced setup for this user.
              My.Forms.MenuSetupUsersUserAdvanced.userindex = userindex
              My.Forms.MenuSetupUsersUserAdvanced.ShowDialog()

            Case lang.names(159)
              'Reset Failed Logins
              '"Login Attempts"

              Dim tmp As New Text.StringBuilder
              tmp.AppendFormat(lang.dialogs(154), users.member(userindex).name)

              Dim result As Integer = msgpopup.showdialog(lang.names(159), tmp.ToString, _
              lang.keyrefsmuli(1, 0, 18, 19), _
              10, False, False, False, False, False, False, False)
              '"Reset failed login attempts Yes or No"
              '*We want to reset so press Yes

              If result = 4 Then

                ' Shifts the PIN history down one slot, working from the top so nothing is
                ' overwritten. For i=1, slot 14 takes slot 13, and for i=14, slot 1 takes slot 0.
                ' The oldest entry in slot 14 is lost.
                For i = 1 To 14
                  users.member(userindex).prevpins((15 - i)) = users.member(userindex).prevpins((14 - i))
                Next

                users.member(userindex).prevpins(0) = users.member(userindex).pin
                ' No save happens here. The cleared PIN is saved at quit because the member then
                ' differs from backupuser.
                users.member(userindex).pin = ""

                ' Empties the builder so it can be reused for the log line.
                tmp.Length = 0
                tmp.AppendFormat("User {0} pin reset.", users.member(userindex).name)
                syslog.add(classsyslog.types.info, tmp.ToString)

              End If

            Case lang.names(61)
              'Delete user

              Dim result As Integer = msgpopup.showdialog(lang.names(61) & " " & users.member(userindex).name, _
              lang.dialogs(2) & lang.dialogs(3), _
              lang.keyrefsmuli(1, 0, 18, 19), _
              10, False, False, False, False, False, False, False)

              'result = 4: = Erase

              If result = 4 Then
                ' Turned into a quit further down, so the form closes right after confirmation.
                deleteuser = True
                syslog.add(classsyslog.types.info, "User " & users.member(userindex).name & " deleted.")
              End If

          End Select ' Select corresponding sel block to the menu position

          ' Cleared so the selection is not handled again when this method is next called.
          menus.action = classmenu.menuaction.none

      ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
          ' Left and right currently make no change. They are only cleared so they are not
          ' reprocessed.
          Dim currentmenuitem As Integer

          currentmenuitem = menus.curpos

          menus.action = classmenu.menuaction.none

          '- Alter any Text for left and right etc.
      End If
    End If


    If deleteuser = True Then
      menus.action = classmenu.menuaction.quit
    End If


    ' A dma action is ignored. As it is not a quit, the menu is simply redrawn below.
    If (menus.action And classmenu.menuaction.dma) Then
      'Can't transfer to network mode.

    ElseIf ((menus.action And classmenu.menuaction.quit) <> 0) _
           Or menus.quittomeasurementdisplay Then

      menus.action = classmenu.menuaction.quit

      If (users.member(userindex).different(backupuser) = True) And deleteuser = False Then
        users.member(userindex).save(False)
      End If

      menus.action = classmenu.menuaction.quit
      ' Setting DialogResult closes the modal form. Closed then saves the key statistics.
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End If

    If menus.action <> classmenu.menuaction.quit Then
      'The rest of the code simply redraws the text and re-writes the menu.

      menus.restorefrom(tempOld)

      setuptext()
      menuupdate()
      screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, labTitle, True, False)

      menus.drawmenu(g)

      timerUpdateHeader.Enabled = True
      menus.kickIdleExit(timerIdleExit)
    End If

  End Sub

  ''' <summary>
  ''' Names the items, adds Delete when allowed, applies greying rules and sets the title. Later
  ''' rules override earlier ones, and it finishes by filling values through menuupdate.
  ''' </summary>
  Sub setuptext(Optional ByVal init As Boolean = False)

    If init = True Then
      menus.clear(True)
    End If


    menus.title = lang.titles(38)

    With menus.item(0)
      .setup(lang.names(160), 1, "") 'users
    End With

    With menus.item(1)
      .setup(lang.names(395), 1, "") 'type
    End With

    With menus.item(2)
      .setup(lang.names(59), 1, "") 'pin
    End With

    With menus.item(3)
      .setup(lang.names(170), 0, "") '"Advanced"
    End With

    ' Four fixed items. Delete becomes item 4, and count 5, only when protectionlevel compares
    ' below operator.
    menus.count = 4

    If users.protectionlevel < classusers.protectionlevels.operator Then
      With menus.item(menus.count)
        .setup(lang.names(61), 0, "")
      End With
      menus.count += 1
    End If

    If userindex <= 4 Then 'Cannot change Super User name and type
      ' This replaces item 0's flags rather than adding to them.
      menus.item(0).flags = &H1 Or classmenu.MENUFLAG_GREYED
    End If

    If users.selectiontype >= classusers.selectiontypes.pinauth Then
      menus.item(2).name = lang.names(414) 'Authorise pin
    End If

    ' Checked after the pinauth rename, so pinresetonly wins. Item 2 is then handled by the Reset
    ' Failed Logins case in menuactions.
    If users.pinresetonly <> 0 Then
      menus.item(2).name = lang.names(159) 'Reset Failed Logins
    End If

    If users.selectiontype = classusers.selectiontypes.networkauthorisation Then

      Dim i As Integer

      menus.item(0).flags = menus.item(0).flags Or classmenu.MENUFLAG_GREYED 'Users

      Dim number_of_users_requiring_authorisation As Integer = 0 'The number of active users requiring authorisation.
      ' Counting starts at index 5, so members 0 to 4 never count. Only active members of the
      ' network authorisation type are counted.
      For i = 5 To users.member.Count - 1
        If users.member(i).usertype = users.usertype(classusers.protectionlevels.networkauthorisation).name And _
        users.member(i).active <> 0 Then
          number_of_users_requiring_authorisation += 1
        End If
      Next

      ' If this member is the only active one of that type, Type and Delete are greyed, so
      ' menuactions will not act on them for this account.
      If number_of_users_requiring_authorisation = 1 And users.member(userindex).usertype = users.usertype(classusers.protectionlevels.networkauthorisation).name And users.member(userindex).active <> 0 Then

          menus.item(1).flags = menus.item(1).flags Or classmenu.MENUFLAG_GREYED 'Type
          menus.item(4).flags = menus.item(4).flags Or classmenu.MENUFLAG_GREYED 'Delete

      End If
    End If

    labTitle.Font = stdfont
    ' The header timer redraws this text, so it must be set before the timer runs.
    labTitle.Text = menus.title & users.member(userindex).name
    menuupdate()

  End Sub

  'Menu KEY Process
  '----------------
  Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
    Dim useraction As Integer

    stats.recordkeypress(e, Global.ADP400.stats.statskeyheld.notheld)

    menus.kickIdleExit(timerIdleExit)

    ' menus interprets the key and sets action. menuactions runs only when there is something to
    ' handle.
    menus.Menu_KeyPress(sender, e)
    useraction = menus.action

    If useraction <> 0 Then
      menuactions()
    End If

  End Sub

  Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown

    menus.kickIdleExit(timerIdleExit)

    'Search For Button presses and translate
    '---------------------------------------

    Select Case e.KeyCode
      ' Key-down only shows the pressed colour. The action runs on key-up through the matching
      ' MouseUp handler.
      Case Keys.F1, Keys.Escape 'The old code has F1 as the cal button, yet manager has F1 as the backbutton...
        picboxSoftA_MouseDown(sender, Nothing)
      Case Keys.F2, Keys.Up
        picboxSoftB_MouseDown(sender, Nothing)
      Case Keys.F3, Keys.Down
        picboxSoftC_MouseDown(sender, Nothing)
      Case Keys.F4, Keys.Enter
        picboxSoftD_MouseDown(sender, Nothing)
    End Select

  End Sub

  Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp

    ' When buttonheld is true, this release is swallowed once and the flag is cleared.
    If buttonheld = False Then 'IF the button has been processed by the keypad tick handler then don't process it.

      stats.recordkey(e.KeyCode, Global.ADP400.stats.statskeyheld.notheld)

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

          ' Left and right are passed on only for items flagged MENUFLAG_BOOLEAN.
          If (menus.item(menus.curpos).flags And classmenu.MENUFLAG_BOOLEAN) Then
            menus.action = classmenu.menuaction.left
            menuactions()
          End If

        Case Keys.Right
          If (menus.item(menus.curpos).flags And classmenu.MENUFLAG_BOOLEAN) Then
            menus.action = classmenu.menuaction.right
            menuactions()
          End If
      End Select
    Else
      buttonheld = False
    End If

  End Sub

  Private Sub MenuSetupUsersUser_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    e.Graphics.Clear(BackColor)
    drawmenuframe(e.Graphics, True)
    menus.drawmenu(e.Graphics)
  End Sub

  Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
    stats.save()
  End Sub

  Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
    g.Dispose()
  End Sub

  ''' <summary>
  ''' The Click handlers have no Handles clause. They run only from the MouseUp handlers, which
  ''' key-up also calls with e as Nothing.
  ''' </summary>
  Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    menus.action = classmenu.menuaction.quit
    menuactions()
  End Sub

  Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    menus.kickIdleExit(timerIdleExit)
    ' Up and down just move the cursor and redraw with the form's Graphics. No action is set.
    menus.Menu_Up() 'F2
    menus.drawmenu(g)
  End Sub

  Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    menus.kickIdleExit(timerIdleExit)
    menus.Menu_Down() 'F3
    menus.drawmenu(g)
  End Sub

  Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    menus.action = classmenu.menuaction.selected
    menuactions()
  End Sub

  '/Buttons.

  Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
    menus.kickIdleExit(timerIdleExit)
    picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
  End Sub

  Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
    picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
    picboxSoftA_Click(sender, e)
  End Sub

  Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
    drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
    drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
    drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
    drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub

  '/Buttons.

  Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
    ' Repaints the header bitmap on every tick using the title set in setuptext.
    drawHeader(headerbitmap, labTitle.Text, False, False)
    picboxHeaderInfo.Image = Me.headerbitmap
  End Sub

  Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
    ' menus records the idle exit, and menuactions then handles the resulting action as it would a
    ' key press.
    Call menus.actionIdleExit()
    menuactions()
  End Sub


End Class
