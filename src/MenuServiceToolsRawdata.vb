''' <summary>
''' Shows a live readout of values collected by pol, refreshed by timerCollectPol, under a header
''' that timerUpdateHeader redraws. Four soft buttons can be pressed with the mouse or with keys.
''' Each press recolours its button on the way down and runs the button's action on release. Only A
''' and D have actions: A stops polling and sets the dialog result, and D pauses or resumes polling.
''' D's caption follows the timer state, so anything that toggles the timer must also repaint
''' picboxSoftD.
''' </summary>
Public Class MenuServiceToolsRawdata
    Private presetmenuindex As Integer = 0
    ''' <summary>
    ''' A single 480-pixel-wide bitmap is reused on every header tick rather than allocating a new
    ''' one each time.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Private Sub MenuServiceToolsRawdata_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        ' Drawing the header once here means it is not blank until the first timer interval
        ' elapses.
        timerUpdateHeader_Tick(sender, e)

        timerCollectPol.Enabled = True
        timerUpdateHeader.Enabled = True

        timerUpdateHeader_Tick(sender, e)

    End Sub


    ''' <summary>
    ''' Key presses reuse the mouse handlers, so KeyDown only shows the pressed colour. A held key
    ''' that auto-repeats just recolours the button again, and the action waits for KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown


        ' The handlers never read the position or click count, so zero values are enough for a
        ' synthesized left-button event.
        Dim fakeevent As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, fakeevent)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, fakeevent)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, fakeevent)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, fakeevent)
        End Select


    End Sub

    ''' <summary>
    ''' Running the action on release means each key press triggers one action, however long the key
    ''' is held.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim fakeevent As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, fakeevent)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseUp(sender, fakeevent)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseUp(sender, fakeevent)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseUp(sender, fakeevent)
        End Select
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Polling stops before the dialog result is set, so no further collect call updates labels
        ' while the form is being dismissed.
        timerCollectPol.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This works as a toggle keyed on the timer's own Enabled flag, which is the only pause
        ' state the form keeps.
        If timerCollectPol.Enabled = True Then
            timerCollectPol.Enabled = False
        Else
            ' On resume the labels are refreshed immediately instead of waiting a full interval
            ' for the first tick.
            timerCollectPol_Tick(sender, e)
            timerCollectPol.Enabled = True
        End If
        ' The Paint handler picks "Pause" or "Continue" from the timer state, so it has to be
        ' forced to repaint after the toggle.
        picboxSoftD.Refresh()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Colour is restored before the action runs. The _Click subs have no Handles clause, so this
    ''' and the keyboard path are how they are reached.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton("Quit", e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' A running timer offers "Pause" and a stopped one offers "Continue", so the caption
        ' always names the action the next press will take.
        If timerCollectPol.Enabled = True Then
            drawbutton("Pause", e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        Else
            drawbutton("Continue", e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header is redrawn into the shared bitmap and reassigned to the picture box on each
        ' tick.
        drawHeader(headerbitmap, "Live Raw Data...", False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuServiceToolsRawdata_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The surface is cleared to the back colour before the frame is drawn, so earlier drawing
        ' does not show through.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    Private Sub timerCollectPol_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCollectPol.Tick
        ' collect is called first, so every label below shows values from the same collection
        ' pass. Each value is shown with its default ToString form, without units or fixed
        ' decimals.
        pol.collect()
        labPhase.Text = pol.phase.ToString
        labPhaseavg.Text = pol.phaseavg.ToString
        labPhasefreq.Text = pol.phasefreq.ToString
        labCvled.Text = pol.cvled.ToString
        labPolbuf.Text = pol.polbuf.ToString
        labLeveldb.Text = pol.leveldb.ToString
        labAbsod.Text = pol.absod.ToString
        labOdz.Text = pol.odz.ToString
        labOd.Text = pol.od.ToString
        labMotorfluc.Text = pol.motorfluc.ToString
        labMotorv.Text = pol.motorv.ToString
        ' Element 0 of temps goes to the probe label and element 1 to the PCB label.
        labTppolprobe.Text = pol.temps(0).ToString
        labTppolpcb.Text = pol.temps(1).ToString
    End Sub
End Class
