' Lets the user view and flip eight permission bits of one user type,
' users.usertype(usertypeindex).rights, through the shared menus object drawn on this form. Keys
' and the four soft buttons all lead into menuactions, which changes the bit under the cursor,
' then rebuilds the labels with setuptext and menuupdate and redraws. A quit action sets
' DialogResult instead. The menu item index is also the bit number, so item 3 edits the bit worth
' 8. The caller must set usertypeindex before Load runs, because setuptext reads it straight away.
' Two timers refresh the header and handle idle exit, and both are stopped when the form closes.
Imports Microsoft.WindowsCE.Forms
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports ADP400.stats


Public Class MenuSetupUsersRights
    ''' <summary>
    ''' Header image, 480 pixels wide, redrawn by timerUpdateHeader and shown in picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    'to determine if stats should be used
    Dim stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Graphics used by the Up and Down soft buttons for quick redraws; it is recreated in Load and
    ''' disposed in menu_Closed.
    ''' </summary>
    Dim g As Graphics = CreateGraphics()
    ''' <summary>
    ''' Index into users.usertype; it must be valid before the form loads, since every label and bit
    ''' edit reads it.
    ''' </summary>
    Public usertypeindex As Integer
    Dim WithEvents timerIdleExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' When True, the next KeyUp is ignored and the flag is cleared, so only one key release is
    ''' skipped.
    ''' </summary>
    Public buttonheld As Boolean


    ''' <summary>
    ''' Stopping both timers here keeps a header redraw or idle-exit tick from running against a
    ''' closing form.
    ''' </summary>
    Private Sub MenuSetupUsersRights_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.timerUpdateHeader.Enabled = False
        Me.timerIdleExit.Enabled = False
    End Sub
    Private Sub MenuSetupUsersRights_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        setuptext(True) 'Must be before screnchanged
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True)

        Me.timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit)
    End Sub

    Public Sub menuupdate()
        ' Each line masks one bit and divides by the same power of two to get 0 or 1, then shows
        ' lang.values(2) for a clear bit or lang.values(3) for a set one. With rights = 5, item 0
        ' gives (5 And 1)/1 = 1, so values(3), and item 1 gives 0, so values(2).
        menus.item(0).value = lang.values(2 + (users.usertype(usertypeindex).rights And 1) / 1)
        menus.item(1).value = lang.values(2 + (users.usertype(usertypeindex).rights And 2) / 2)
        menus.item(2).value = lang.values(2 + (users.usertype(usertypeindex).rights And 4) / 4)
        menus.item(3).value = lang.values(2 + (users.usertype(usertypeindex).rights And 8) / 8)
        menus.item(4).value = lang.values(2 + (users.usertype(usertypeindex).rights And 16) / 16)
        menus.item(5).value = lang.values(2 + (users.usertype(usertypeindex).rights And 32) / 32)
        menus.item(6).value = lang.values(2 + (users.usertype(usertypeindex).rights And 64) / 64)
        menus.item(7).value = lang.values(2 + (users.usertype(usertypeindex).rights And 128) / 128)
    End Sub

    Public Sub menuactions()
        Dim bit As Integer
        Dim value As Integer
        Dim oldmenus As New classmenu

        Me.timerUpdateHeader.Enabled = False
        Me.timerIdleExit.Enabled = False
        ' Snapshot of the menu state so restorefrom can put it back after the edit; the quit path
        ' never restores it.
        menus.backupto(oldmenus)

        If (menus.action = classmenu.menuaction.selected) Or (menus.action = classmenu.menuaction.left) Or (menus.action = classmenu.menuaction.right) Then
            ' The cursor position is the bit number, e.g. curpos 2 gives bit 4.
            bit = 1 << menus.curpos
            value = (users.usertype(usertypeindex).rights And bit) / bit
            If (menus.action And classmenu.menuaction.selected) Then
                ' Select hands the current 0 or 1 and the item name to alist.autolist; whatever
                ' value holds afterwards is written back below.
                alist.autolist(value, menus.item(menus.curpos).name, 2, 2)
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                ' Left and Right flip the bit directly, without a list.
                value = value Xor 1
            End If
            value = value << menus.curpos
            ' Not binds tighter than And, and And tighter than Or, so this clears the bit and then
            ' ORs in the new one. For rights 5 and curpos 1: bit 2, value 0 toggled to 1, shifted
            ' to 2, (5 And Not 2) Or 2 = 7.
            users.usertype(usertypeindex).rights = users.usertype(usertypeindex).rights And Not bit Or value
            ' Reset so the same action is not handled twice and the quit test below sees none.
            menus.action = classmenu.menuaction.none
        End If

        ' Setting quittomeasurementdisplay also forces a quit. The DialogResult set here closes a
        ' form shown with ShowDialog.
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

        ' Any action other than quit redraws the menu with fresh labels and values and turns the
        ' header timer back on.
        If (menus.action <> classmenu.menuaction.quit) Then
            menus.restorefrom(oldmenus)

            setuptext()
            menuupdate()
            Dim gr As Graphics
            gr = CreateGraphics()
            menus.drawmenu(gr)
            gr.Dispose()
            Me.timerUpdateHeader.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Only Load passes init to clear the menu; later calls just relabel the same eight items. Item
    ''' order must match the bit order used in menuupdate and menuactions.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then
            menus.clear(True)
        End If
        menus.title = lang.names(162) + " - " + users.usertype(usertypeindex).name
        menus.item(0).setup(lang.keyrefs(4), 3)
        menus.item(1).setup(lang.names(403), 3)
        menus.item(2).setup(lang.names(404), 3)
        menus.item(3).setup(lang.names(6), 3)
        menus.item(4).setup(lang.names(247), 3)
        menus.item(5).setup(lang.names(278), 3)
        menus.item(6).setup(lang.names(3), 3)
        menus.item(7).setup(lang.names(279), 3)

        ' Eight items, one for each bit handled in menuupdate and menuactions.
        menus.count = 8
        labTitle.Font = stdfont
        labTitle.Text = menus.title

        Me.menuupdate()
    End Sub

    ''' <summary>
    ''' Typed characters go to the menu's own handler, and any action it sets is processed here.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Hardware keys mirror the soft buttons. Key down only changes the button colour, and
    ''' menu_KeyUp then runs the click. The event argument is passed as Nothing.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape 'Menu Quit
                picboxSoftA_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up 'Menu Up
                picboxSoftB_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down 'Menu down
                picboxSoftC_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter 'Menu Select
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If buttonheld = False Then ' make sure all the buttons needing a press are done on key up, where all others are done on key down
            stats.recordkey(e.KeyCode)
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape 'Menu Quit
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up 'Menu Up
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down 'Menu down
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
                ' Left and Right act only on items whose flags include bit 2.
                Case Windows.Forms.Keys.Left
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Windows.Forms.Keys.Right
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else 'allow next key
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Full repaint: background, frame, then menu.
    ''' </summary>
    Private Sub MenuSetupUsersRights_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Stats are saved once, on close, and the shared Graphics is released.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
        g.Dispose()
    End Sub
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub
    ''' <summary>
    ''' Up and Down only move the cursor and redraw through g. They change no rights, so menuactions
    ''' is not called.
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

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' Release restores the colour and then runs the click action; touch and key paths both come
    ''' through here.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header with the current title on each tick, and reassigns the image so the
    ''' picture box shows the updated bitmap.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' On idle timeout the menu sets its own action, and menuactions handles it as it would a key
    ''' press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub


End Class
