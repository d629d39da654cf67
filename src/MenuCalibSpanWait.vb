' Shows a waiting screen that stays open until the pol buffer reports stable, then closes with OK,
' or with Abort if the first soft key is used. Load resumes the sensor and pumps messages until it
' leaves the paused state, then starts a half-second spinner. Closing stops every timer and pauses
' the sensor again, waiting the same way until it reports paused. Key presses are routed through
' the soft-key mouse handlers, so keyboard and touch share one path: the down handler sets the
' pressed colour, and the up handler restores it and runs the click action.
Imports System.ComponentModel
Imports System.Drawing.Bitmap
Public Class MenuCalibSpanWait

    Dim presetmenuindex As Integer = 0

    ''' <summary>
    ''' When set, the next key release only clears this flag and fires no soft-key release action.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Redrawn by each header tick and reassigned to the header picture box; 480 pixels wide.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    Private WithEvents timerUpdateSpinner As New Timer
    ''' <summary>
    ''' Kept in 0 to 7; selects which 64-pixel-wide column of the spinner strip is drawn.
    ''' </summary>
    Dim spinnerframe As Integer = 0

    Dim softkeycaption() As String = {"Quit", "", "", ""}

    Private Sub MenuCalibSpanWait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        drawPolBufBar(optics.Av, BsVertProgressBar1)

        Me.BackColor = backgroundcolour

        labTitle.Text = lang.names(7)
        ' The check timer is enabled before the wait below, so its ticks can already run during
        ' the DoEvents calls.
        timerCheckPol.Enabled = True

        polsensor.pol.pause = False

        ' Busy-waits in 10 ms steps while pumping messages, so the form stays responsive until the
        ' sensor has actually resumed.
        While polsensor.pol.status = polsensor.classPol.statuses.paused
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        End While


        spinnerframe = 0

        ' At 500 ms per frame, the eight frames make one full spinner turn every 4 seconds.
        timerUpdateSpinner.Interval = 500
        timerUpdateSpinner.Enabled = True

        ' Called directly so the header is drawn at once instead of waiting for the first timer
        ' tick.
        timerUpdateHeader_Tick(sender, e)

    End Sub


    Private Sub MenuCalibSpanWait_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Timers are stopped before the wait below so that no tick redraws or sets DialogResult
        ' while the form is closing.
        timerUpdateSpinner.Enabled = False
        timerCheckPol.Enabled = False
        timerUpdateHeader.Enabled = False
        polsensor.pol.pause = True

        ' Mirrors the wait in Load: the form does not finish closing until the sensor confirms it
        ' is paused.
        While polsensor.pol.status <> polsensor.classPol.statuses.paused
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        End While

    End Sub

    ''' <summary>
    ''' F1 or Escape maps to soft key A, F2 to B, F3 to C, and F4 or Enter to D; Nothing stands in
    ''' for the mouse arguments.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp


        ' Releases reach the click actions only through these MouseUp calls.
        If Not buttonheld Then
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

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Setting DialogResult on a form shown with ShowDialog closes it and returns Abort to the
        ' caller.
        Me.DialogResult = System.Windows.Forms.DialogResult.Abort

    End Sub

    ''' <summary>
    ''' B, C and D have no action; releasing them only restores their colour.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub


    ''' <summary>
    ''' Restoring the colour and then calling the click is what turns a key or mouse release into
    ''' the soft-key action.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Only soft key A draws a caption; the other Paint handlers are empty.
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub


    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub


    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub


    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    End Sub


    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Each repaint clears the form and redraws the frame, the current spinner frame and both
    ''' texts, so nothing persists between paints.
    ''' </summary>
    Private Sub MenuCalibSpanWait_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(backgroundcolour)

        drawmenuframe(e.Graphics, True)

        drawSpinner(e.Graphics)

        e.Graphics.DrawString(lang.names(120), stdfontbold, colourandconnect.stdbrushblack, 110, 65)

        ' The rectangle makes the dialog text wrap within 320 by 50 pixels, starting at 110, 96.
        Dim RectF1 As New RectangleF(110, 96, 320, 50)
        e.Graphics.DrawString(lang.dialogs(45), stdfont, colourandconnect.stdbrushblack, RectF1)
    End Sub

    Private Sub timerCheckPol_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCheckPol.Tick
        drawPolBufBar(optics.Av, BsVertProgressBar1)

        ' When the buffer becomes stable, the timer stops itself before setting OK, so a later
        ' tick cannot set the result again.
        If polsensor.pol.polbufstatus = polsensor.classPol.polbufstatuses.stable Then

            timerCheckPol.Enabled = False

            Me.DialogResult = System.Windows.Forms.DialogResult.OK

        End If
    End Sub
    Private Sub timerUpdateSpinner_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateSpinner.Tick
        ' Draws straight onto the form between paints, and the Graphics object is disposed right
        ' after use.
        Dim g As Graphics = Me.CreateGraphics
        drawSpinner(g)
        g.Dispose()
        ' Advances after drawing, so the next tick shows the next frame; for example, frame 7
        ' becomes 8 and wraps to 0.
        spinnerframe = spinnerframe + 1
        If spinnerframe > 7 Then
            spinnerframe = 0
        End If
    End Sub

    Private Sub drawSpinner(ByRef g As Graphics)
        ' The source x offset is frame times 64; for frame 3 that is 192, taking pixels 192 to 255
        ' of the strip.
        Dim srcrect As New Rectangle(spinnerframe * 64, 0, 64, 64)
        Dim destrect As New Rectangle(25, 61, 64, 64)
        g.DrawImage(picSpinner.Image, destrect, srcrect, GraphicsUnit.Pixel)
    End Sub

    Private Sub MenuCalibSpanWait_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged

    End Sub
End Class
