' A three-entry help menu form driven by four soft keys, where choosing an entry sets
' MenuHelpInfoData.datamode and opens that dialog. Keyboard and mouse input both end in the picbox
' handlers or in menuactions, which acts on the code left in menus.action. Before acting,
' menuactions stops both timers and snapshots the menu. Unless the action is quit, it then
' restores the snapshot, redraws and restarts the timers. One timer refreshes the header bitmap,
' the other quits the form after idle time, and key statistics are saved when the form closes.
Imports Microsoft.VisualBasic
Imports ADP400.stats

Partial Public Class MenuHelpInfo
#Region "Constants"


#End Region

#Region "Variables"
    ''' <summary>
    ''' Off-screen header image, 480 wide and headerheight tall, redrawn on every timerUpdateHeader
    ''' tick and then assigned to picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Receives each key in KeyPress and KeyUp and is written out once in the Closed handler.
    ''' </summary>
    Private stats As New classStatsForm(Me.ToString)

    ''' <summary>
    ''' Declared WithEvents so timerIdleExit_Tick can handle it; every user input calls kickIdleExit
    ''' on it, so it only fires after a period with no keys or taps.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer

    ''' <summary>
    ''' While True, the next KeyUp does nothing except reset this flag to False.
    ''' </summary>
    Public buttonheld As Boolean

#End Region

#Region "Form Level"

    ''' <summary>
    ''' Both timers are stopped so that neither a header redraw nor an idle quit runs while the form
    ''' is closing.
    ''' </summary>
    Private Sub MenuHelpInfo_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub
    Private Sub MenuHelpInfo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        'Initialise menu structure
        menus.title = lang.names(4)
        ' The menu is cleared before the entries are set up; item indices 0 to 2 are what
        ' menuactions maps one-to-one onto datamode.
        menus.clear(True)

        menus.item(0).setup("Software", 0, "")
        menus.item(1).setup("Hardware", 0, "")
        menus.item(2).setup("Network", 0, "")

        menus.count = 3

        ' Must follow the menus.title assignment, since setuptext copies menus.title into
        ' labTitle.
        Call setuptext(True)

        'Initialise header
        Call screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        'Start Timers
        timerUpdateHeader.Enabled = True

        ' The idle-exit timer is armed last, once the menu and header are ready.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Empty hook, called after the menu is restored and from setuptext.
    ''' </summary>
    Public Sub menuupdate()
    End Sub

    Public Sub menuactions()
        Dim originalmenu As New classmenu
        Dim mtemp As Integer
        Dim gtemp As Graphics


        ' Timers are stopped so that an idle quit or header tick cannot fire while the modal data
        ' dialog is open.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False


        ' Snapshot of the menu state, handed back by restorefrom further down in every case except
        ' quit.
        menus.backupto(originalmenu)

        ' Bit value 4 in flags blocks the entry; for example flags = 6 gives 6 And 4 = 4, so
        ' neither select nor left/right is handled.
        If ((menus.item(menus.curpos).flags And 4) = 0) Then
            'Selected?
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                ' In all actions may swap curpos to appropreate
                ' action for that menus.item.

                Select Case menus.curpos
                    ' Entries 0, 1 and 2 select datamode 0, 1 and 2; any other position leaves
                    ' datamode as it was.
                    Case 0
                        MenuHelpInfoData.datamode = 0
                    Case 1
                        MenuHelpInfoData.datamode = 1
                    Case 2
                        MenuHelpInfoData.datamode = 2
                    Case Else

                End Select
                ' ShowDialog blocks until the data dialog closes. The action is then reset to
                ' none, so the quit test below does not fire.
                MenuHelpInfoData.ShowDialog()
                menus.action = classmenu.menuaction.none

                ' Left or Right ?
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                ' Just changed parameter selected
                mtemp = menus.curpos
                menus.action = classmenu.menuaction.none
            End If

        Else
            ' Menu option is disabled.
        End If

        ' A dma action does nothing here. A quit action, or a set quittomeasurementdisplay, sets
        ' DialogResult to Cancel.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then
        ElseIf menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            ' Quitting
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' On quit the snapshot is not restored and both timers stay off, because the form is
        ' ending. Every other action restores the snapshot, redraws and restarts the timers.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(originalmenu)
            menuupdate()
            ' Drawing goes straight onto a temporary Graphics so the menu updates at once; it is
            ' disposed right after use.
            gtemp = Me.CreateGraphics

            menus.drawmenu(gtemp)
            gtemp.Dispose()

            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        ' The label takes the shared stdfont and the current menus.title.
        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

#End Region

#Region "Sub Menu Handlers"
    ''' <summary>
    ''' menus.Menu_KeyPress may set menus.action; only a value other than none leads on to
    ''' menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, statskeyheld.notheld)

        Call menus.Menu_KeyPress(sender, e)

        If menus.action <> classmenu.menuaction.none Then
            Call menuactions()
        End If
    End Sub

    ''' <summary>
    ''' KeyDown only colours the matching soft key and restarts the idle timer; the real action
    ''' comes on KeyUp. Passing Nothing as the event args is harmless, because the MouseDown
    ''' handlers never read e.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown


        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, Nothing)
        End Select

    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Need to use repeat counts for scrolling speed...
        menus.kickIdleExit(timerIdleExit)

        If buttonheld = False Then
            stats.recordkey(e.KeyCode, statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Call picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up
                    Call picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down
                    Call picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    Call picboxSoftD_MouseUp(sender, Nothing)

                Case Keys.Left
                    ' Left and right are only acted on when bit value 2 is set in the current
                    ' entry's flags; otherwise the arrow is ignored.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        Call menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        Call menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ' Button Handlers

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Goes through menuactions, which sets DialogResult to Cancel because the action is quit.
        menus.action = classmenu.menuaction.quit
        Call menuactions()
    End Sub
    ''' <summary>
    ''' Up and Down only move the cursor and redraw; they bypass menuactions, so the timers keep
    ''' running.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim g As Graphics
        menus.Menu_Up()
        g = Me.CreateGraphics
        menus.drawmenu(g)
        g.Dispose()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim g As Graphics
        menus.Menu_Down()
        g = Me.CreateGraphics
        menus.drawmenu(g)
        g.Dispose()

    End Sub
    ''' <summary>
    ''' Select goes through menuactions, which opens the data dialog for the current entry.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        Call menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' The Click handlers have no Handles clause, so they run only from these MouseUp handlers,
    ''' from the KeyUp mapping and from the idle timer.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        ' Each soft key takes its caption from lang.keyrefs: index 1 for A, 6 for B, 7 for C and 8
        ' for D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)

    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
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
        Call picboxSoftC_Click(sender, e)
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
        Call picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header is rebuilt from labTitle.Text, so a title change shows on the next tick.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuHelpInfo_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears to the form colour, then draws the frame and then the menu, so the
        ' menu ends up on top.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuHelpInfo_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Closed runs after Closing, so both timers are already stopped when the statistics are
        ' saved.
        stats.save()
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' After menus.actionIdleExit, an idle timeout takes the same path as soft key A and quits
        ' the form.
        menus.actionIdleExit()
        Call picboxSoftA_Click(Nothing, Nothing)
    End Sub

#End Region


End Class
