''' <summary>
''' Lets the user edit globals.datetimein.value as a string of digits in a fixed format, and hands
''' the result back through datetimein.action and the form's DialogResult. startentry renders the
''' value into entrytext, and typedigit, nextfield and previousdigit move entrypos over its digit
''' positions. Each of these ends in showentry, which mirrors the text and highlight in txtValue.
''' Key-down and mouse-down only colour a soft key; the action runs on release through the Click
''' handlers. Only a successful acceptentry parse stores the value and closes with OK, while soft
''' key A and the idle timer close with Cancel.
''' </summary>
Public Class frmOBDAREX_DateTimeEntry
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    Dim g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Armed in Load by setupIdleExit and restarted by kickIdleExit on each key and soft-key press;
    ''' when it ticks, the form closes as if soft key A were pressed.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' The entry is the date in the current date format plus " HH:mm" unless
    ''' dateonly is set. Digits typed overwrite the digits of that text one by one from entrypos;
    ''' the separators are skipped and never typed.
    ''' </summary>
    Private entryformat As String
    ''' <summary>
    ''' Its length is fixed by entryformat, since typedigit only swaps one character for another, so
    ''' each character stays where TryParseExact expects it.
    ''' </summary>
    Private entrytext As String
    ''' <summary>
    ''' Index into entrytext of the highlighted character, from 0 up to entrytext.Length; it reaches
    ''' Length once a digit is written in the last position.
    ''' </summary>
    Private entrypos As Integer

    ''' <summary>
    ''' Fonts are set before startentry so the first showentry lays out the text in its final font;
    ''' the header timer starts only after screenchanged has drawn the header once.
    ''' </summary>
    Private Sub frmOBDAREX_DateTimeEntry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        'set layout
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        'general screen setup
        Me.BackColor = globals.backgroundcolour

        With labTitle
            .Text = globals.datetimein.title
            .Font = globals.stdfont
        End With

        With labCaption
            .Text = globals.datetimein.caption
            .Font = globals.stdfont
        End With

        txtValue.Font = globals.stdfont
        startentry()

        'setup updating header
        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        'setup idle exit
        globals.menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    Private Sub frmOBDAREX_DateTimeEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'tidy up timers
        timerIdleExit.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub

#Region "entry"
    ''' <summary>
    ''' Starts the entry from datetimein.value, with the first digit selected.
    ''' </summary>
    Friend Sub startentry()
        ' For a format such as dd/MM/yyyy the entry is 10 characters with 8 digits; with the time
        ' added it is 16 characters with 12 digits.
        entryformat = globals.config.datetime.currentdateformat
        If Not globals.datetimein.dateonly Then entryformat &= " HH:mm"
        ' The invariant culture fixes the separators the format produces, and acceptentry parses
        ' with the same culture, so the text round-trips whatever the system culture is.
        entrytext = globals.datetimein.value.ToString(entryformat, Globalization.CultureInfo.InvariantCulture)
        entrypos = 0
        showentry()
    End Sub

    ''' <summary>
    ''' Writes the digit at the next digit position and moves on by one. Past the last digit the
    ''' digit is ignored.
    ''' </summary>
    Friend Sub typedigit(ByVal digit As Char)
        ' Separators are skipped first: with 05/03/2024 and entrypos 2, on the slash, the position
        ' moves to 3 and the digit replaces the 0 of the month.
        Do While entrypos < entrytext.Length AndAlso Not Char.IsDigit(entrytext(entrypos))
            entrypos += 1
        Loop
        If entrypos < entrytext.Length Then
            ' No range is checked here, so a month of 13 can be typed; such text is only rejected
            ' when acceptentry parses it.
            entrytext = entrytext.Substring(0, entrypos) & digit & entrytext.Substring(entrypos + 1)
            ' After the last digit of a field, entrypos is left on the separator, so that
            ' separator is what showentry highlights until the next digit is typed.
            entrypos += 1
        End If
        showentry()
    End Sub

    ''' <summary>
    ''' Moves to the first digit of the next field, and from the last field back to the first.
    ''' </summary>
    Friend Sub nextfield()
        ' First the rest of the current field's digits are passed: with 05/03/2024 14:07 and
        ' entrypos 1, this stops on the slash at 2, and the next loop moves on to 3, the month.
        Do While entrypos < entrytext.Length AndAlso Char.IsDigit(entrytext(entrypos))
            entrypos += 1
        Loop
        Do While entrypos < entrytext.Length AndAlso Not Char.IsDigit(entrytext(entrypos))
            entrypos += 1
        Loop
        ' From anywhere in the last field both loops run to the end of the text, so the position
        ' wraps to the first field.
        If entrypos >= entrytext.Length Then entrypos = 0
        showentry()
    End Sub

    ''' <summary>
    ''' Moves back to the digit before the current position.
    ''' </summary>
    Private Sub previousdigit()
        ' The body runs before the test, so the position moves back at least one. From 3 in 05/03
        ' it goes to 2, a slash, then to 1, a digit, and stops; the loop never tests the character
        ' at 0.
        Do
            entrypos -= 1
        Loop While entrypos > 0 AndAlso Not Char.IsDigit(entrytext(entrypos))
        ' From position 0 the loop leaves entrypos at -1, which is clamped back to the first
        ' character.
        If entrypos < 0 Then entrypos = 0
        showentry()
    End Sub

    ''' <summary>
    ''' Takes the entry into datetimein.value when it is a real date and time, such as 29/02 only
    ''' in a leap year. Returns False and leaves the value unchanged otherwise.
    ''' </summary>
    Friend Function acceptentry() As Boolean
        Dim entered As Date
        ' The same format and culture as startentry are used, so only the digit values can fail: a
        ' day 31 in a 30-day month, hour 24 or minute 60 make TryParseExact return False.
        If Date.TryParseExact(entrytext, entryformat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, entered) Then
            globals.datetimein.value = entered
            Return True
        End If
        Return False
    End Function

    Private Sub showentry()
        txtValue.Text = entrytext
        txtValue.SelectionStart = entrypos
        txtValue.SelectionLength = 1
    End Sub
#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        'update date/time
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' Reports the idle exit to the menus, then closes through the same path as soft key A, so
    ''' datetimein.value is left unchanged.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        'quit
        globals.menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Setting DialogResult on a modal form closes it; datetimein.action carries the same Cancel,
    ''' and datetimein.value is not touched.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'quit
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        globals.datetimein.action = Windows.Forms.DialogResult.Cancel
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

    ''' <summary>
    ''' datetimein.value changes only on the OK path, which closes the form, so startentry rebuilds
    ''' the text from the value the screen opened with and puts the cursor back at the start.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'back to the value the entry started with
        globals.menus.kickIdleExit(timerIdleExit)
        startentry()

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        globals.menus.kickIdleExit(timerIdleExit)
        nextfield()

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'return the date entered; an impossible date keeps the screen open
        globals.menus.kickIdleExit(timerIdleExit)
        If acceptentry() Then
            timerUpdateHeader.Enabled = False
            timerIdleExit.Enabled = False
            globals.datetimein.action = Windows.Forms.DialogResult.OK
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub

    Private Sub frmOBDAREX_DateTimeEntry_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        globals.menus.kickIdleExit(timerIdleExit)
        ' The text box only shows the entry; every key is handled here.
        e.Handled = True
        ' Digits write into the entry and backspace moves back one digit without changing it;
        ' every other character is ignored.
        If Char.IsDigit(e.KeyChar) Then
            typedigit(e.KeyChar)
        ElseIf e.KeyChar = ControlChars.Back Then
            previousdigit()
        End If

    End Sub

    ''' <summary>
    ''' Key-down only colours the matching soft key; the action runs on key-up through MouseUp and
    ''' Click. Escape pairs with F1, Right with F3 and Enter with F4.
    ''' </summary>
    Private Sub frmOBDAREX_DateTimeEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        globals.menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Right
                picboxSoftC_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
        e.Handled = True

    End Sub
    Private Sub frmOBDAREX_DateTimeEntry_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseUp(sender, Nothing)
            Case Windows.Forms.Keys.F2
                picboxSoftB_MouseUp(sender, Nothing)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Right
                picboxSoftC_MouseUp(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseUp(sender, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Each soft key press restarts the idle timer and shows the button in its down colour until
    ''' release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(globals.lang.keyrefs(9), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(globals.lang.keyrefs(22), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(globals.lang.keyrefs(16), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.right)
    End Sub

    Private Sub frmOBDAREX_DateTimeEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        drawmenuframe(e.Graphics, True)
        Dim rect As Rectangle
        ' With the left and top 3 pixels out and 5 added to width and height, the box reaches 2
        ' pixels past the panel's right and bottom edges.
        rect = New Rectangle(paneltxtValueBack.Left - 3, paneltxtValueBack.Top - 3, paneltxtValueBack.Width + 5, paneltxtValueBack.Height + 5)
        drawRoundedBox(e.Graphics, rect, stdpen, stdinvbrush)

    End Sub

End Class
