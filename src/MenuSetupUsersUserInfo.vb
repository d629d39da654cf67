' Shows read-only details of one user, chosen by userindex, on two pages that soft key D (or
' F4/Enter) toggles between. Keyboard keys are routed through the same MouseDown/MouseUp handlers
' as the on-screen soft keys, so button colour feedback and actions live in one place. Soft key A,
' F1/Escape and the idle-exit timer all close the form with OK through picboxSoftA_Click. While
' the form is open, a header timer redraws a shared bitmap into the header box. userindex must be
' valid before the form paints, because every row reads users.member(userindex).
Imports System.ComponentModel
Imports System.Threading
Imports System.Data.SqlServerCe
Imports Rebex
Imports Rebex.Net


Public Class MenuSetupUsersUserInfo
    ''' <summary>
    ''' Reused on every header tick: drawHeader draws into it, and it is then assigned to
    ''' picboxHeaderInfo.Image.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' 0 shows the identity rows and 1 shows the dates and lockout row; the D click wraps it, so
    ''' only 0 and 1 occur.
    ''' </summary>
    Private page As Byte = 0
    ''' <summary>
    ''' Set by the caller and used as the index into users.member without a range check here.
    ''' </summary>
    Public userindex As Integer
    ''' <summary>
    ''' When true, the next KeyUp only clears this flag, so releasing that key triggers no action;
    ''' nothing in this form sets it true.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuSetupUsersUserInfo_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stopping both timers here keeps a late tick from redrawing the header or running the
        ' idle exit against a closing form.
        timerIdleExit.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub MenuSetupUsersUserInfo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '   corner / soft key layout
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        '   basic colours
        Me.BackColor = globals.backgroundcolour


        '   title
        labTitle.Font = globals.stdfont
        ' Load draws the header with the same title text that the header timer redraws later.
        labTitle.Text = globals.lang.names(196)

        '   go to first page
        page = 0

        '   header information
        Call colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        ' The header timer starts only after screenchanged has prepared the header bitmap and box.
        timerUpdateHeader.Enabled = True

        '   setup automatic menu exit if interface left idle
        globals.menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        '   restart the idle menu exit count
        globals.menus.kickIdleExit(timerIdleExit)

        ' e is passed on as Nothing, so the MouseDown handlers must not read it; the key only
        ' drives the colour change and idle kick.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If buttonheld = False Then

            '   restart the idle menu exit count
            globals.menus.kickIdleExit(timerIdleExit)

            ' The MouseUp handlers pass Nothing on to the Click handlers, so no Click handler may
            ' depend on e either.
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    '   soft key actions
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The header timer is stopped before DialogResult is set, because setting it ends a
        ' modally shown form.
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' The B and C actions are empty, so those keys only give colour feedback and restart the idle
    ''' count.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Example: page 0 becomes 1; page 1 becomes 2, which wraps back to 0.
        page = page + 1
        If page > 1 Then page = 0
        ' The new page is drawn at once on a temporary Graphics, which is disposed afterwards,
        ' rather than waiting for a Paint event.
        Dim g As Graphics = Me.CreateGraphics
        drawpage(g)
        g.Dispose()
    End Sub

    '   button starts to get pressed
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        ' Any touch on a soft key restarts the idle exit count, the same as a key press.
        globals.menus.kickIdleExit(timerIdleExit)

        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    '   button is released
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' The button colour is restored before the action runs, so the up colour is set even when
        ' the action closes the form.
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP

        picboxSoftA_Click(sender, e)
    End Sub

    '   draw button
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Only A and D paint a label; the B and C paint handlers are empty, so those buttons show
        ' no text.
        drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleLeft)
    End Sub

    ' button starts to get pressed
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        globals.menus.kickIdleExit(timerIdleExit)

        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    ' button is released
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP

        picboxSoftB_Click(sender, e)
    End Sub

    '   draw button
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    ' button starts to get pressed
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        globals.menus.kickIdleExit(timerIdleExit)

        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    ' button is released
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    '   draw button
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    ' button starts to get pressed
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        globals.menus.kickIdleExit(timerIdleExit)

        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    ' button is released
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP

        picboxSoftD_Click(sender, e)
    End Sub

    '   draw button
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(globals.lang.keyrefs(52), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleLeft)
    End Sub

    '   header information
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Runs on every tick until the form closes or soft key A is used.
        drawHeader(headerbitmap, globals.lang.names(196), False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    '   menu layout
    Private Sub MenuSetupUsersUserInfo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Me.drawpage(e.Graphics)
    End Sub
    ''' <summary>
    ''' Clears the form, draws the frame, then writes label/value rows from y = 52 down in 30-pixel
    ''' steps; both Paint and the D click call it.
    ''' </summary>
    Private Sub drawpage(ByRef g As Graphics)
        Dim boolvalue As String

        Dim verticaladditive As Integer = 30
        Dim vertical As Integer = 52

        g.Clear(BackColor)
        globals.drawmenuframe(g, True)

        If page = 0 Then
            ' then write the menu items, or parts of the menu
            globals.drawVersionData(g, vertical, globals.lang.names(160) & ":", globals.users.member(userindex).name, "")
            vertical = vertical + verticaladditive
            globals.drawVersionData(g, vertical, globals.lang.names(396) & ":", globals.users.member(userindex).actualname, "")
            vertical = vertical + verticaladditive
            globals.drawVersionData(g, vertical, globals.lang.names(395) & ":", globals.users.member(userindex).usertype, "")
            vertical = vertical + verticaladditive

            ' The PIN row is left out for network authorisation, so the rows below it move up one
            ' step: on a non-network page 0 the rows sit at 52, 82, 112, 142, 172 and 202; on a
            ' network page 0 the tag and active rows move to 142 and 172.
            If users.selectiontype <> classusers.selectiontypes.networkauthorisation Then
                ' only draw the pin row if not a network user...
                If globals.users.protectionlevel = classusers.protectionlevels.cfr Then
                    globals.drawVersionData(g, vertical, globals.lang.names(397) & ":", "* " & globals.lang.names(400) & " *", "")
                Else
                    ' An empty PIN shows the names(401) placeholder instead of a blank value.
                    If globals.users.member(userindex).pin = "" Then
                        globals.drawVersionData(g, vertical, globals.lang.names(397) & ":", "* " & globals.lang.names(401) & " *", "")
                    Else
                        globals.drawVersionData(g, vertical, globals.lang.names(397) & ":", globals.users.member(userindex).pin, "")
                    End If
                End If
                vertical = vertical + verticaladditive
            End If

            ' The tag row shows values(7) by default and switches to values(80) whenever tagid is
            ' non-empty.
            boolvalue = lang.values(7)
            If globals.users.member(userindex).tagid <> "" Then
                boolvalue = lang.values(80)
            End If
            globals.drawVersionData(g, vertical, globals.lang.names(398) & ":", boolvalue, "")
            vertical = vertical + verticaladditive

            ' The active value is used as an offset from 2 in lang.values; for example, 0 selects
            ' values(2) and 1 selects values(3).
            boolvalue = globals.lang.values(2 + users.member(userindex).active)
            globals.drawVersionData(g, vertical, globals.lang.names(391) & ":", boolvalue, "")
        Else
            ' Dates use the configured date format followed by a 24-hour time.
            globals.drawVersionData(g, vertical, globals.lang.names(392) & ":", users.member(userindex).dob.ToString(globals.config.datetime.currentdateformat & " HH:mm:ss"), "")
            vertical = vertical + verticaladditive

            ' Network-authorised users get only the date-of-birth row on page 1.
            If globals.users.selectiontype <> classusers.selectiontypes.networkauthorisation Then
                globals.drawVersionData(g, vertical, globals.lang.names(394) & ":", users.member(userindex).lastpinchange.ToString(globals.config.datetime.currentdateformat & " HH:mm:ss"), "")
                vertical = vertical + verticaladditive

                ' The lockout row appears only when lockout is enabled and the user's failed
                ' logins have reached the limit; for example, limit 3 with 3 failures shows it,
                ' while a limit of 0 never does.
                If globals.users.userlockout > 0 And globals.users.member(userindex).failedlogin >= globals.users.userlockout Then
                    globals.drawVersionData(g, vertical, globals.lang.names(413) & ":", users.member(userindex).lockedoutinfo, "")
                End If
            End If
        End If
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        '   exit menu
        globals.menus.actionIdleExit()
        ' Once the idle action has run, the form closes through the same path as soft key A, which
        ' also stops the header timer.
        picboxSoftA_Click(Nothing, Nothing)

    End Sub
End Class
