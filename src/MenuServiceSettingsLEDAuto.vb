''' <summary>
''' Runs an automatic LED current setup on the sensor reached through polsensor.ComPol and reports
''' whether the absorbance it reaches matches a target. Loading starts timerCollectProgressData,
''' whose ticks move the shared progress field through three stages: sending the command and target,
''' counting 32 progress characters, then reading the result lines into panelResults. The form's
''' Paint shows a wait message until the last stage, and the A soft key draws and accepts Quit only
''' after it. Function and arrow keys are forwarded to the soft-key mouse handlers.
''' </summary>
Public Class MenuServiceSettingsLEDAuto
    ''' <summary>
    ''' Stages held in progress; Paint compares them with &lt;, so they must stay in this ascending
    ''' order.
    ''' </summary>
    Private Const PROGRESS_GETSET As Integer = 0
    Private Const PROGRESS_STARTED As Integer = 1
    Private Const PROGRESS_FINSHED As Integer = 2
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim progress As Integer
    ''' <summary>
    ''' Target absorbance; it is sent to the sensor as a text line, and the result passes when the
    ''' reported value is within 0.01 of it.
    ''' </summary>
    Public aimabsod As Single
    ''' <summary>
    ''' When True, the next key release only clears this flag and is not forwarded to a soft key.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceSettingsLEDAuto_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        Me.panelResults.BackColor = backgroundcolour
        ' When emulatedpol is nonzero the dialog returns OK at once, and the timer is never
        ' enabled, so no serial exchange happens.
        If (config.service.emulatedpol <> 0) Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Exit Sub
        End If
        timerUpdateHeader_Tick(sender, e)
        panelResults.Visible = False
        progress = PROGRESS_GETSET
        ' Enabled only after progress is reset, because the first tick reads progress to decide to
        ' send the start command.
        Me.timerCollectProgressData.Enabled = True
        BsProgressBar1.value = 0
    End Sub

    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A left-button event at 0,0 lets keys reuse the soft-key mouse handlers, none of which
        ' read the event's position.
        Dim mouseevent As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, mouseevent)
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseDown(sender, mouseevent)
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseDown(sender, mouseevent)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, mouseevent)
            Case Else
                Exit Sub
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mouseevent As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Call picboxSoftA_MouseUp(sender, mouseevent)
                Case Keys.F2, Keys.Up
                    Call picboxSoftB_MouseUp(sender, mouseevent)
                Case Keys.F3, Keys.Down
                    Call picboxSoftC_MouseUp(sender, mouseevent)
                Case Keys.F4, Keys.Enter
                    Call picboxSoftD_MouseUp(sender, mouseevent)
                Case Else
                    Exit Sub
            End Select
        Else
            ' Swallows this release so a held key does not also fire its soft key when let go.
            buttonheld = False
        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Quit is drawn only once the result is in; the timer refreshes this box at that point.
        If progress <> PROGRESS_FINSHED Then
            Exit Sub
        End If
        drawbutton("Quit", e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Presses before the result is read are ignored, so this key cannot close the dialog
        ' mid-exchange.
        If progress <> PROGRESS_FINSHED Then
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(Me.headerbitmap, Me.labTitle.Text, False, False)
        Me.picboxHeaderInfo.Image = Me.headerbitmap
    End Sub

    Private Sub MenuServiceSettingsLEDAuto_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        ' Covers the GETSET and STARTED stages; once finished only the frame is drawn and
        ' panelResults shows the values.
        If progress < PROGRESS_FINSHED Then
            Dim labelstring As String = lang.dialogs(104) + lang.dialogs(105)
            Dim pBox As New Bitmap(PictureBoxWait.Image)
            Dim attr As New Imaging.ImageAttributes
            ' Using the top-left pixel as both ends of the colour key makes every pixel of that
            ' colour transparent, so the wait image's background does not cover the frame.
            attr.SetColorKey(pBox.GetPixel(0, 0), pBox.GetPixel(0, 0))
            Dim destRect As New Rectangle(36, 64, pBox.Width, pBox.Height)
            e.Graphics.DrawImage(pBox, destRect, 0, 0, pBox.Width, pBox.Height, GraphicsUnit.Pixel, attr)
            e.Graphics.DrawString(lang.names(120), stdfontbold, Brushes.Black, 110, 70)
            e.Graphics.DrawString("Setting LED Current", stdnarrowfont, Brushes.Black, New RectangleF(110, 101, 360, 50))
            attr.Dispose()
            pBox.Dispose()
        End If
    End Sub

    Private Sub timerCollectProgressData_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCollectProgressData.Tick
        Dim response As String = ""
        Dim responseline As String

        ' Static, so the count of progress characters carries over between ticks; ticks after the
        ' FINISHED stage match neither branch and do nothing.
        Static datacount As Integer = 0

        If progress = PROGRESS_GETSET Then
            ' Pauses, clears pending input, sends ESC then "A", waits 50 ms, reads one reply line
            ' whose text is not used, then sends the target as a line; these waits block the UI
            ' thread.
            DozeMS(400)
            polsensor.flushcompol()
            polsensor.ComPol.Write(Chr(&H1B))
            polsensor.ComPol.Write("A")
            DozeMS(50)
            polsensor.inputstringcompol(response, 10)
            polsensor.ComPol.WriteLine(aimabsod.ToString)
            progress = PROGRESS_STARTED
        ElseIf progress = PROGRESS_STARTED Then
            ' At most one character is taken per tick, so the bar rises by one for each of the 32
            ' characters and the tick interval limits how fast they are drained.
            If datacount < 32 AndAlso polsensor.ComPol.BytesToRead > 0 Then
                responseline = polsensor.ComPol.ReadChar
                datacount += 1
                BsProgressBar1.value = datacount
            End If
            If datacount = 32 Then
                ' Until the sensor starts sending the result, later ticks check again.
                If polsensor.ComPol.BytesToRead = 0 Then
                    Exit Sub
                End If

                ' Two bytes ahead of the result lines are read and discarded.
                responseline = polsensor.ComPol.ReadByte
                responseline = polsensor.ComPol.ReadByte
                polsensor.inputstringcompol(response, 10)
                Dim tokens() As String
                ' Result lines are split on '=' and tokens(1) is the text after the first one, so
                ' a line ending "=1.234" yields 1.234; a line with no '=' makes tokens(1) throw.
                tokens = response.Split(New [Char]() {"="c})
                Dim actualabsod As Single
                actualabsod = Convert.ToSingle(tokens(1))

                polsensor.inputstringcompol(response, 10)

                tokens = response.Split(New [Char]() {"="c})
                ' The second line's value is stored as a 16-bit integer; "=120" stores 120, and
                ' text out of Int16 range throws.
                polsensor.pol.ledcurrent = Convert.ToInt16(tokens(1))


                ' The pass band is strictly under 0.01: aim 1.50 with actual 1.495 differs by
                ' 0.005 and passes, while actual 1.52 differs by 0.02 and fails.
                If Math.Abs(aimabsod - actualabsod) < 0.01 Then
                    labResult.Text = "LED Setup Passed"
                Else
                    labResult.Text = "LED Setup Failed"
                End If
                labAimABSOD.Text = aimabsod.ToString()
                labActualOD.Text = actualabsod.ToString()
                labLEDCurrent.Text = polsensor.pol.ledcurrent.ToString

                ' Set before the refreshes below so the form's Paint drops the wait message and
                ' the A key's Paint draws Quit.
                progress = PROGRESS_FINSHED

                BsProgressBar1.Visible = False
                Me.Refresh()
                picboxSoftA.Refresh()
                panelResults.Visible = True

                ' Discards any bytes left after the result so later reads start with an empty
                ' input buffer.
                polsensor.flushcompol()
            End If
        End If
    End Sub
End Class
