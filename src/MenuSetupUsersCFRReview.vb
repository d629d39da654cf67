' Shows a review screen with a username and an activity name passed in by the caller, plus a
' prompt, and closes with a Yes or No dialog result. Function keys F1 to F4, with Escape and Enter
' as aliases, are routed to the same four soft-button picture boxes as touch input. A key press
' colours a button down and a release colours it up and fires its click. Every input restarts the
' idle timer, whose expiry runs the shared idle-exit action and then the A button's click. A
' second timer redraws the header bitmap until a choice is made or the form closes.
Option Strict Off
Option Explicit On
Imports Microsoft.WindowsCE.Forms
Partial Public Class MenuSetupUsersCFRReview
#Region "Windows Form Designer generated code "


#End Region

    Dim WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Allocated once at 480 pixels wide and redrawn in place on each header tick, so the picture
    ''' box keeps showing the same bitmap object.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Copied into its label only during Load, so callers must set it and actname before the form
    ''' loads; later changes are not shown.
    ''' </summary>
    Public username As String = "" 'passed in
    Public actname As String = ""
    ''' <summary>
    ''' When True, the next key release is swallowed: no button-up or click runs and the flag resets
    ''' to False.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Both timers are stopped so neither can tick on a form that is closing.
    ''' </summary>
    Private Sub MenuSetupUsersCFRReview_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.timerIdleExit.Enabled = False
        Me.timerUpdateHeader.Enabled() = False
    End Sub

    Private Sub MenuSetupUsersCFRReview_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, _
            Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)

        Me.BackColor = backgroundcolour


        Me.labTitle.Text = lang.names(163)
        Me.labTitle.Font = stdfont

        Me.labUsernameCaption.Text = lang.names(160) + ":" '"Username"
        Me.labUsernameCaption.Font = stdfont

        Me.labUsername.Text = Me.username
        Me.labUsername.Font = stdfont

        Me.labActNameCaption.Text = lang.names(396) + ":"
        Me.labActNameCaption.Font = stdfont

        Me.labActName.Text = Me.actname
        Me.labActName.Font = stdfont

        Me.labText.Text = lang.dialogsnext(149, 2)
        Me.labText.Font = stdfont

        ' Runs after the title text is set, because the header drawing reads the title label.
        screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, Me.labTitle, True, False)

        ' Starts the periodic header redraw, which picboxSoftC_Click, picboxSoftD_Click and the
        ' Closing handler stop again.
        Me.timerUpdateHeader.Enabled = True ' allow this timer to run

        menus.setupIdleExit(Me.timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Mirrors touch input: the mapped button's MouseDown is called with Nothing for its arguments,
    ''' which those handlers never read.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        menus.kickIdleExit(Me.timerIdleExit)

        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.F1, Keys.Escape
                Me.picboxSoftA_MouseDown(sender, Nothing)
            Case System.Windows.Forms.Keys.F2
                Me.picboxSoftB_MouseDown(sender, Nothing)
            Case System.Windows.Forms.Keys.F3
                Me.picboxSoftC_MouseDown(sender, Nothing)
            Case System.Windows.Forms.Keys.F4, Keys.Enter
                Me.picboxSoftD_MouseDown(sender, Nothing)
        End Select

    End Sub

    ''' <summary>
    ''' Completes the key press started in menu_KeyDown by calling the matching MouseUp, which
    ''' restores the colour and fires the click.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If buttonheld = False Then
            menus.kickIdleExit(Me.timerIdleExit)

            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.F1, Keys.Escape
                    Me.picboxSoftA_MouseUp(sender, Nothing)
                Case System.Windows.Forms.Keys.F2
                    Me.picboxSoftB_MouseUp(sender, Nothing)
                Case System.Windows.Forms.Keys.F3
                    Me.picboxSoftC_MouseUp(sender, Nothing)
                Case System.Windows.Forms.Keys.F4, Keys.Enter
                    Me.picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Setting DialogResult ends a modally shown form and returns Yes to the caller; the header
    ''' timer is stopped first so it cannot redraw during the close.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Yes
    End Sub

    ''' <summary>
    ''' Same as picboxSoftC_Click but returns No. Enter reaches this button through F4's mapping.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.No
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The click runs on release rather than press, so the down colour stays visible while the key
    ''' or stylus is held.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' Only C and D draw captions; the A and B paint handlers draw nothing.
        drawbutton(lang.keyrefs(18), e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(19), e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header using the current title text and reassigns the image so the picture
        ' box shows the updated bitmap.
        drawHeader(Me.headerbitmap, Me.labTitle.Text, False, False)
        Me.picboxHeaderInfo.Image = Me.headerbitmap
    End Sub

    Private Sub MenuSetupUsersCFRReview_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' The background is cleared before the frame is drawn so that each repaint starts from the
        ' form's colour.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        ' Runs after the shared idle-exit action and passes Nothing for both arguments, which the
        ' A click handler does not use.
        picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
