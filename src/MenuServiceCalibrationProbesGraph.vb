''' <summary>
''' Shows the recent temperature history as a strip chart, with a green band for the allowed error
''' around the setpoint, and lets the user move or zoom the vertical axis with four soft buttons.
''' Load sets the first range, creates the pens and fonts, draws once and starts the timer. Each
''' timer tick then redraws the header and the chart. The fields ymin and ymax hold the state that
''' the buttons share: B and C change them and redraw, D switches between move and zoom, and the B
''' and C captions follow the mode. Keys are mapped onto the same mouse handlers, so key presses and
''' clicks take one path.
''' </summary>
Public Class MenuServiceCalibrationProbesGraph
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Lower and upper values of the visible vertical range. Every pixel mapping divides by ymax -
    ''' ymin, so ymax must stay above ymin.
    ''' </summary>
    Dim ymin As Single
    Dim ymax As Single
    ''' <summary>
    ''' Splits the range into 8 equal steps, which gives 9 labelled values (i = 0 to 8).
    ''' </summary>
    Dim noofmajorgridlines As Integer = 8

    ''' <summary>
    ''' Soft button D cycles adjustmentMode between these two values. Buttons B and C read it to
    ''' choose between moving and zooming.
    ''' </summary>
    Const ADJUSTMENTMODE_ZOOM As Integer = 0
    Const ADJUSTMENTMODE_MOVE As Integer = 1
    Dim adjustmentMode As Integer


    Dim bmChart As Bitmap

    Dim penblack As Pen
    Dim pengrey As Pen
    Dim penblue As Pen
    Dim penred As Pen
    Dim pengreen As Pen
    Dim fttiny As Font
    Dim sbtextonform As SolidBrush

    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and skips the button's MouseUp, so no click
    ''' action runs.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceCalibrationProbesGraph_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        ' The first window is the setpoint ±1, so the range is 2 and each gridline step is 0.25.
        ymin = teccontrol.setpoint - 1
        ymax = teccontrol.setpoint + 1

        adjustmentMode = ADJUSTMENTMODE_MOVE

        ' The chart bitmap is created once at the picture box's size and is reused on every
        ' redraw.
        bmChart = New Bitmap(picChartProbe.Width, picChartProbe.Height)

        penblack = New Pen(Color.Black)
        pengrey = New Pen(Color.Gray)
        penblue = New Pen(Color.Blue)
        penred = New Pen(Color.Red)
        pengreen = New Pen(Color.Green)

        fttiny = New Font("Tahoma", 7, FontStyle.Bold)
        sbtextonform = New SolidBrush(Color.Black)

        ' Calling the tick handler directly shows the header and chart at once instead of after
        ' the first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, "Peltier Data", False, False)
        picboxHeaderInfo.Image = headerbitmap

        updateChartProbe()



    End Sub
    ''' <summary>
    ''' Keeps the current range width but centres it on the sample previoustemps(centeredon, 0),
    ''' snapped to a whole gridline step. For example, with range 2, step 0.25 and sample 37.1: 37.1
    ''' * 4 = 148.4, CLng gives 148, and 148 / 4 = 37.0. That makes ymin 36 and ymax 38.
    ''' </summary>
    Private Sub recenterchart(ByVal centeredon As Integer)
        'centered on a particular place 
        Dim yrange As Single
        Dim increment As Single
        Dim v1 As Single

        yrange = ymax - ymin
        increment = yrange / noofmajorgridlines

        ' Multiplying by 1/increment, rounding with CLng and dividing again snaps the value to the
        ' nearest multiple of increment.
        v1 = CLng(teccontrol.previoustemps(centeredon, 0) * (1 / increment)) / (1 / increment)

        ymin = v1 - yrange / 2
        ymax = v1 + yrange / 2

    End Sub
    ''' <summary>
    ''' Rebuilds the whole chart in bmChart on every call. It clears the bitmap, fills the tolerance
    ''' band, draws the gridlines and labels, draws the four series, adds the status text and then
    ''' assigns the bitmap to the picture box.
    ''' </summary>
    Private Sub updateChartProbe()
        Dim g As Graphics
        Dim i As Integer = 0
        Dim y(4) As Integer
        Dim ylast(3) As Single
        Dim ydouble(4) As Single

        Dim page As Integer
        Dim pointer As Pen
        Dim MeasureGridString As SizeF

        Dim yoffset As Integer
        Dim linetype As Integer
        Dim item As Integer

        Dim yrange As Single

        Dim sformat As String = "0.0"
        ' Ranges under 1 need two decimals. With range 0.5, for example, each step is 0.0625, and
        ' one decimal would repeat labels.
        If ymax - ymin < 1.0 Then sformat = "0.00"

        yrange = ymax - ymin
        Dim increment As Single
        increment = yrange / noofmajorgridlines

        g = Graphics.FromImage(bmChart)


        ' create a graph based on the y scale and x scale chosen
        ' also grab the last points to allow continuation of any line
        'from the previous page


        g.Clear(Color.White)

        ' paint the +/- area that is acceptable 
        Dim yplus As Single

        ' A value v maps to the pixel height - (v - ymin)/(ymax - ymin) * height, so larger values
        ' are drawn higher. For example, with height 200, range 36 to 38, setpoint 37 and limit
        ' 0.25: the top is 200 - (1.25/2)*200 = 75 and bandheight is 0.5/2*200 = 50, so the band
        ' covers 75 to 125.
        yplus = (teccontrol.setpoint + instrument.peltieraccuracylimit)
        yplus = picChartProbe.Height - (yplus - ymin) / (ymax - ymin) * picChartProbe.Height
        Dim bandheight As Single = (instrument.peltieraccuracylimit * 2 / (ymax - ymin)) * picChartProbe.Height
        Dim bandbrush As New SolidBrush(Color.LightGreen)
        g.FillRectangle(bandbrush, 0, CInt(yplus), bmChart.Width, CInt(bandheight))
        bandbrush.Dispose()


        'converting into y pixels
        Dim xoffset As Single
        ' The bottom and top labels are placed inside the bitmap edges and get no line. Only the
        ' inner values get dashed gridlines.
        For i = 0 To noofmajorgridlines
            ' you want lines every valgridmajor

            MeasureGridString = g.MeasureString((ymin + increment * i).ToString(sformat), fttiny)

            If i = 0 Then
                g.DrawString((ymin + increment * i).ToString(sformat), fttiny, sbtextonform, 12, picChartProbe.Height - MeasureGridString.Height)
            ElseIf i = noofmajorgridlines Then
                g.DrawString((ymin + increment * i).ToString(sformat), fttiny, sbtextonform, 12, 0)
            Else

                ' The inner lines sit height/8 * i pixels up from the bottom, for example 25
                ' pixels per step at height 200.
                yoffset = picChartProbe.Height - (picChartProbe.Height / noofmajorgridlines * i)

                ' Comparing in whole hundredths lets the setpoint line match even with Single
                ' rounding error. That line is black and the others are grey.
                If CLng((ymin + increment * i) * 100) = CLng(teccontrol.setpoint * 100) Then
                    pointer = penblack

                Else
                    pointer = pengrey
                End If

                ' Draws dashes 4 pixels long every 10 pixels, starting 6 pixels past the measured
                ' label width.
                For xoffset = MeasureGridString.Width + 6 To picChartProbe.Width Step 10
                    g.DrawLine(pointer, CInt(xoffset), yoffset, CInt(xoffset + 4), yoffset)
                Next

                g.DrawString((ymin + increment * i).ToString(sformat), fttiny, sbtextonform, 12, yoffset - MeasureGridString.Height / 2)

            End If
        Next

        ' now asign y pixels

        For page = 0 To teccontrol.noofprevioustemps - 1

            ' Each sample column plots four series. Rows 0, 7, 5 and 6 of previoustemps are drawn
            ' in black, blue, red and green.
            For linetype = 0 To 3
                Select Case linetype
                    Case 0
                        item = 0
                    Case 1
                        item = 7
                    Case 2
                        item = 5
                    Case Else
                        item = 6
                End Select
                ydouble(linetype) = picChartProbe.Height - (teccontrol.previoustemps(item, page) - ymin) / (ymax - ymin) * picChartProbe.Height

                ' Math.Round returns a Double, and storing it in the Integer array throws if the
                ' value is out of range or NaN. In that case the point is put at pixel 0, the top
                ' edge.
                Try
                    y(linetype) = Math.Round(ydouble(linetype))
                Catch e As Exception
                    y(linetype) = 0
                End Try
            Next

            ' connect to the last set of points
            If page <> 0 Then
                ' Samples are 2 pixels apart along x. The first column has no earlier point, so it
                ' is only stored and each later column draws a segment back to it.
                g.DrawLine(penblack, (page - 1) * 2, CInt(ylast(0)), page * 2, y(0))
                g.DrawLine(penblue, (page - 1) * 2, CInt(ylast(1)), page * 2, y(1))
                g.DrawLine(penred, (page - 1) * 2, CInt(ylast(2)), page * 2, y(2))
                g.DrawLine(pengreen, (page - 1) * 2, CInt(ylast(3)), page * 2, y(3))
            End If

            ' Keeps this column's pixels so the next column can join its segments to them.
            For i = 0 To 3
                ylast(i) = y(i)
            Next
        Next

        ' Writes the peltier direction and heatcool values at x = 240 along the top edge.
        g.DrawString("Direction=" & peltier.direction.ToString & ",Heatcool=" & peltier.heatcool.ToString, fttiny, sbtextonform, 240, 0)
        g.Dispose()
        picChartProbe.Image = bmChart

    End Sub
    ''' <summary>
    ''' Sends F1/Escape, F2/Up, F3/Down and F4/Return to the MouseDown of soft buttons A to D, using
    ''' a left-button event built here. Keys therefore show the same pressed colour as the mouse.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim mea As MouseEventArgs

        mea = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, mea)

            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up ' Curser
                picboxSoftB_MouseDown(sender, mea)

            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down  ' cursor
                picboxSoftC_MouseDown(sender, mea)

            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Return
                picboxSoftD_MouseDown(sender, mea)

        End Select
    End Sub
    ''' <summary>
    ''' Sends the same keys to the matching MouseUp, which restores the colour and runs the button's
    ''' action.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim mea As MouseEventArgs
        mea = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then

            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, mea)

                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up ' Curser
                    picboxSoftB_MouseUp(sender, mea)

                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down  ' cursor
                    picboxSoftC_MouseUp(sender, mea)

                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Return
                    picboxSoftD_MouseUp(sender, mea)

                Case Windows.Forms.Keys.Left

                Case Windows.Forms.Keys.Right

            End Select

        Else
            buttonheld = False
        End If
    End Sub
    '*******************************
    ' set up buttons 

    ' soft buttons

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Stopping the timer before DialogResult closes the form keeps the ticks from redrawing
        ' while the form closes.
        timerUpdateHeader.Enabled = False

        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub
    ''' <summary>
    ''' In zoom mode this halves the range around its centre, for example range 2 becomes 1 with
    ''' ymin + 0.5 and ymax - 0.5. It only zooms while the range is over 0.08, so the range stays
    ''' above 0.04. In move mode it shifts both bounds up by one gridline step (diff/8).
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim diff As Single

        diff = ymax - ymin

        If adjustmentMode = ADJUSTMENTMODE_ZOOM Then

            ' Zooming IN
            If diff > 0.08 Then
                ymin = ymin + (diff / 4)
                ymax = ymax - (diff / 4)
            End If

        ElseIf adjustmentMode = ADJUSTMENTMODE_MOVE Then

            ' Moving UP
            ymin = ymin + diff / 8
            ymax = ymax + diff / 8

        End If

        updateChartProbe()

    End Sub
    ''' <summary>
    ''' Zoom out doubles the range around its centre, for example 2 becomes 4, with no upper limit.
    ''' Move down shifts both bounds down by one gridline step.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim diff As Single

        diff = ymax - ymin

        If adjustmentMode = ADJUSTMENTMODE_ZOOM Then

            'Zoom out
            ymin = ymin - diff / 4
            ymax = ymax + diff / 4

        ElseIf adjustmentMode = ADJUSTMENTMODE_MOVE Then

            'Moving Down
            ymin = ymin - diff / 8
            ymax = ymax - diff / 8

        End If


        updateChartProbe()

    End Sub
    ''' <summary>
    ''' Cycles 0 → 1 → 0. Only the B and C buttons are repainted, so their captions change. The
    ''' chart is not redrawn because the range has not changed.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        adjustmentMode += 1


        If adjustmentMode > ADJUSTMENTMODE_MOVE Then
            adjustmentMode = ADJUSTMENTMODE_ZOOM
        End If

        picboxSoftB.Refresh()
        picboxSoftC.Refresh()

    End Sub

    ' soft button A

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP

        ' The Click handlers have no Handles clause, so they run only through MouseUp, from the
        ' mouse or from menu_KeyUp.
        picboxSoftA_Click(sender, e)


    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ' soft button B
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP

        picboxSoftB_Click(sender, e)

    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' The caption follows adjustmentMode, which is why picboxSoftD_Click refreshes this
        ' button.
        If adjustmentMode = ADJUSTMENTMODE_MOVE Then
            drawbutton("Move Up", e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        ElseIf adjustmentMode = ADJUSTMENTMODE_ZOOM Then
            drawbutton("Zoom In", e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub

    ' soft button C
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, _
               ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP

        picboxSoftC_Click(sender, e)

    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        If adjustmentMode = ADJUSTMENTMODE_MOVE Then
            drawbutton("Move Down", e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        ElseIf adjustmentMode = ADJUSTMENTMODE_ZOOM Then
            drawbutton("Zoom Out", e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If

    End Sub

    ' soft button D
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, _
               ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, _
              ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP

        picboxSoftD_Click(sender, e)

    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton("Adjust", e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub
    ''' <summary>
    ''' Clears the form to its background colour before drawmenuframe draws the frame.
    ''' </summary>
    Private Sub MenuServiceCalibrationProbesGraph_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

End Class
