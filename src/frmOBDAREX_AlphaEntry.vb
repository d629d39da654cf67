' Runs a modal text-entry dialog: it reads its title, caption, starting text and options from the
' shared alphain object, and hands back the entered text and a quit, change or enter action
' through alphain and the form's DialogResult. Numpad digits use multi-tap entry: repeated presses
' of one digit cycle through a row of keyoptions, and timerKeyTimeout commits the pending
' character. Other printable keys come in through the KeyPress handler. The real text lives in
' txtValue.Tag, while txtValue.Text holds the display copy from formatentry, which may mask it
' with '*'. Drawing goes into bmbuffer and is then copied to the form. Soft keys A–D, the idle
' timer and an optional RFID poll are the ways the dialog closes.
Partial Public Class frmOBDAREX_AlphaEntry

#Region " Declarations "

    ''' <summary>
    ''' Multi-tap table. The row is the numpad digit and the column is the position in that key's
    ''' cycle. Column 12 holds the digit itself, and zero entries are empty slots that the cycling
    ''' loops skip. Column 13 is zero in every row and is never selected, because the cycle wraps
    ''' from 13 back to 0.
    ''' </summary>
    Public keyoptions(,) As Byte = { _
        {Asc("+"), Asc("$"), Asc("%"), Asc("*"), Asc("/"), Asc("#"), Asc("<"), Asc("="), Asc(">"), Asc("_"), 0, 0, Asc("0"), 0}, _
        {Asc(" "), Asc("-"), Asc("?"), Asc("!"), Asc("."), Asc(":"), Asc(";"), Asc(""""), Asc("'"), Asc("("), Asc(")"), 0, Asc("1"), 0}, _
        {Asc("A"), Asc("B"), Asc("C"), 0, 0, 0, 0, 0, 0, 0, 0, 0, Asc("2"), 0}, _
        {Asc("D"), Asc("E"), Asc("F"), 0, 0, 0, 0, 0, 0, 0, 0, 0, Asc("3"), 0}, _
        {Asc("G"), Asc("H"), Asc("I"), 0, 0, 0, 0, 0, 0, 0, 0, 0, Asc("4"), 0}, _
        {Asc("J"), Asc("K"), Asc("L"), 0, 0, 0, 0, 0, 0, 0, 0, 0, Asc("5"), 0}, _
        {Asc("M"), Asc("N"), Asc("O"), 0, 0, 0, 0, 0, 0, 0, 0, 0, Asc("6"), 0}, _
        {Asc("P"), Asc("Q"), Asc("R"), Asc("S"), 0, 0, 0, 0, 0, 0, 0, 0, Asc("7"), 0}, _
        {Asc("T"), Asc("U"), Asc("V"), 0, 0, 0, 0, 0, 0, 0, 0, 0, Asc("8"), 0}, _
        {Asc("W"), Asc("X"), Asc("Y"), Asc("Z"), 0, 0, 0, 0, 0, 0, 0, 0, Asc("9"), 0}}
    ''' <summary>
    ''' Header image that screenchanged and timerUpdateHeader_Tick redraw and show in
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Digit of the previous numpad press. It is set to 999 or 99 (never a digit 0–9) whenever the
    ''' next press must start a new character instead of continuing the cycle.
    ''' </summary>
    Public lastkeydata As Integer
    ''' <summary>
    ''' Digit of the current numpad press, used as the keyoptions row. It is also read by
    ''' updatescreen and timerKeyHeld_Tick after the key event has finished.
    ''' </summary>
    Public currentkeydata As Integer
    ''' <summary>
    ''' Column in keyoptions of the character currently being cycled.
    ''' </summary>
    Public keyindex As Byte
    ''' <summary>
    ''' True while the starting text from alphain is still shown untouched; the first typed
    ''' character replaces it instead of appending.
    ''' </summary>
    Public defaulttext As Boolean
    ''' <summary>
    ''' KeyValue of the last KeyDown, so that KeyUp only acts on a key whose press this form also
    ''' saw.
    ''' </summary>
    Dim keydownvalue As Integer
    ''' <summary>
    ''' Set by a numpad KeyDown so the KeyPress that follows is swallowed and the digit is not added
    ''' a second time as a literal character.
    ''' </summary>
    Public nokeypress As Boolean
    Private WithEvents timerRFIDSymbolFlash As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Animation frame (0 or 1) for the RFID symbol, toggled on each flash tick.
    ''' </summary>
    Private rfidflashingframe As Byte
    ''' <summary>
    ''' Off-screen buffer sized to the form in Load; updatescreen draws everything here first and
    ''' then copies it to the form in one DrawImage.
    ''' </summary>
    Private bmbuffer As Bitmap
    ''' <summary>
    ''' Graphics object for the form surface. Load disposes and recreates it, because a form that is
    ''' shown again has a new window.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics
    Private WithEvents timerShowError As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Error text shown in the note area in place of alphain.note; it is cleared by
    ''' timerShowError_Tick.
    ''' </summary>
    Dim temperror As String = ""
#End Region

#Region " Options "

    ''' <summary>
    ''' Draws a black tab with a rounded top above soft key B. Two 8-pixel circles at the top
    ''' corners are joined by an 8-pixel-high bar and a body rectangle. The label "ABC" or "abc"
    ''' follows the current case and is centred at screenwidth/2 − screenwidth/8; for example, a
    ''' 480-pixel width puts the centre at 180.
    ''' </summary>
    Private Sub dispCaseIcon(ByRef g As Graphics)
        Dim s As String
        Dim posit As Rectangle
        Dim strSizeA, strSizeB As SizeF
        strSizeA = g.MeasureString("ty", stdfont) 'ascender and descender from regular size
        posit = New Rectangle(picboxSoftB.Left - 4, picboxSoftB.Top - picboxSoftB.Height - 4 + 7, picboxSoftB.Width + 7, picboxSoftB.Height - 7)

        g.DrawEllipse(stdpen, posit.Left, posit.Top, 8, 8)
        g.FillEllipse(stdbrushblack, posit.Left, posit.Top, 8, 8)
        g.DrawEllipse(stdpen, posit.Left + (posit.Width - 8), posit.Top, 8, 8)
        g.FillEllipse(stdbrushblack, posit.Left + (posit.Width - 8), posit.Top, 8, 8)
        g.DrawRectangle(stdpen, posit.Left + 4, posit.Top, posit.Width - 8, 8)
        g.FillRectangle(stdbrushblack, posit.Left + 4, posit.Top, posit.Width - 8, 8)
        g.DrawRectangle(stdpen, posit.Left, posit.Top + 4, posit.Width, posit.Height - 4)
        g.FillRectangle(stdbrushblack, posit.Left, posit.Top + 4, posit.Width, posit.Height - 4)

        s = "ABC"
        If alphain.lcase Then s = "abc"
        strSizeB = g.MeasureString(s, stdfont)
        g.DrawString(s, stdfont, stdbrushwhite, screenwidth / 2 - (screenwidth / 8) - strSizeB.Width / 2 + 1.5, screenheight - footerheight - 4 - strSizeA.Height - 1)
    End Sub

    ''' <summary>
    ''' Draws the strip of characters available on the key being cycled. The strip is right-aligned
    ''' at x 476 in 20-pixel cells, and the selected cell is inverted. key is the ASCII code of the
    ''' digit, so key − 48 gives the keyoptions row.
    ''' </summary>
    Private Sub dispKeyOptions(ByVal key As Byte, ByVal keyindex As Byte, ByRef g As Graphics)
        Dim Numkeyoptions As Integer
        Dim i, posx, posy, keywidth As Integer
        Dim Posit As Rectangle
        Dim ChrSet(13) As String
        Dim strSizeA As SizeF
        Dim tempBrush As SolidBrush
        Dim keyoptionsactual As Integer
        Dim keylocation As Integer
        Dim keywidthtouse As Integer = 20

        posx = 476
        posy = headerheight + 2

        'Optimised display of options
        i = 0 : keyoptionsactual = 0
        ' Collects the non-empty columns 0–12 into ChrSet, skipping zero slots. For key '2',
        ' columns 0,1,2 give A,B,C; columns 3–11 are skipped; column 12 gives '2'. The result is 4
        ' options. keylocation records which displayed cell matches keyindex, so keyindex 12 maps
        ' to cell 3.
        Do While keyoptionsactual < 13
            ChrSet(i) = Chr(keyoptions(key - 48, keyoptionsactual))
            If keyoptionsactual = keyindex Then keylocation = i
            If alphain.lcase Then ChrSet(i) = ChrSet(i).ToLower
            i = i + 1
            keyoptionsactual = keyoptionsactual + 1
            ' The inner skip stops at column 12, so the digit column is always shown and column 13
            ' is never reached.
            Do While keyoptions(key - 48, keyoptionsactual) = 0 And keyoptionsactual < 12
                keyoptionsactual = keyoptionsactual + 1
            Loop
        Loop
        Numkeyoptions = i

        strSizeA = g.MeasureString("yt", stdsmallfont)
        keywidth = strSizeA.Height + 5

        tempBrush = New SolidBrush(backgroundcolour)

        ' The strip's left edge is 476 minus the number of options times 20. With 4 options it
        ' starts at 396 and runs to the screen edge.
        Posit = New Rectangle(posx - (Numkeyoptions * keywidthtouse), posy + 2, screenwidth - (posx - (Numkeyoptions * keywidthtouse)), keywidth - 2)

        ' The first cell carries the rounded lower-left corner. When it is selected, that corner
        ' and cell are filled black. Otherwise the outline is drawn and the corner area is filled
        ' with the background colour.
        If keylocation = 0 Then
            g.FillEllipse(stdbrushblack, Posit.Left, Posit.Top + Posit.Height - 8, 8, 8)
            g.DrawEllipse(stdpen, Posit.Left, Posit.Top + Posit.Height - 8, 8, 8)
            g.DrawLine(stdpen, Posit.Left, Posit.Top, Posit.Left, Posit.Top + Posit.Height - 4)
            g.DrawLine(stdpen, Posit.Left + 4, Posit.Top + Posit.Height, screenwidth, Posit.Top + Posit.Height)

            g.FillRectangle(stdbrushblack, Posit.Left + 1, Posit.Top, keywidthtouse, Posit.Height - 4)
            g.FillRectangle(stdbrushblack, Posit.Left + 4, Posit.Top + Posit.Height - 4 - 1, keywidthtouse - 4 + 1, 5)
        Else
            g.DrawEllipse(stdpen, Posit.Left, Posit.Top + Posit.Height - 8, 8, 8)
            g.DrawLine(stdpen, Posit.Left, Posit.Top, Posit.Left, Posit.Top + Posit.Height - 4)
            g.DrawLine(stdpen, Posit.Left + 4, Posit.Top + Posit.Height, screenwidth, Posit.Top + Posit.Height)

            g.FillRectangle(tempBrush, Posit.Left + 1, Posit.Top, keywidthtouse, Posit.Height - 4)
            g.FillRectangle(tempBrush, Posit.Left + 4, Posit.Top + Posit.Height - 4 - 1, keywidthtouse, 5)
        End If
        tempBrush.Dispose()

        ' Cell i starts at 476 − (Numkeyoptions − i) × 20. The selected cell (other than the
        ' first, already filled above) gets a black fill and white text; all other cells get black
        ' text.
        For i = 0 To Numkeyoptions - 1
            If i = keylocation Then
                If i <> 0 Then g.FillRectangle(stdbrushblack, posx - ((Numkeyoptions - i) * keywidthtouse), posy, keywidthtouse, keywidth)
                tempBrush = stdbrushwhite
            Else
                tempBrush = stdbrushblack
            End If
            strSizeA = g.MeasureString(ChrSet(i), stdsmallfont)
            g.DrawString(ChrSet(i), stdsmallfont, tempBrush, _
                posx - ((Numkeyoptions - i) * keywidthtouse) + (keywidthtouse / 2) - strSizeA.Width / 2 + 2, _
                posy + 3)
        Next

    End Sub

#End Region

#Region " Form control "

    ''' <summary>
    ''' Resets the form for each showing: rebuilds the form graphics and the back buffer, lays out
    ''' the controls, loads the text and caption from alphain, clears the multi-tap state and starts
    ''' the header, RFID and idle timers as needed.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window
        Me.DialogResult = Windows.Forms.DialogResult.None   'and keeps its last result under Mono
        Dim mysizeA, mysizeB As SizeF
        keydownvalue = 0
        layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)
        mysizeB = g.MeasureString(alphain.caption, stdfont)

        Me.BackColor = backgroundcolour
        Me.labTitle.Text = alphain.title

        ' Tag keeps the raw text and Text keeps the display copy. Passing the full length as
        ' curpos with no reveal gives a fully masked copy for masked entry types.
        Me.txtValue.Tag = alphain.text
        Me.txtValue.Text = formatentry(alphain.text, alphain.text.Length, False)
        Me.txtValue.Font = stdfont
        Me.txtValue.BackColor = backgroundcolour
        Me.txtValue.ForeColor = Color.Black

        Me.labCaption.Text = alphain.caption

        ' Switches to the narrow font when the caption would not fit within the label width less 2
        ' pixels.
        If (mysizeB.Width > labCaption.Width - 2) Then
            Me.labCaption.Font = stdnarrowfont
        Else
            Me.labCaption.Font = stdfont
        End If
        Me.paneltxtValueBack.BackColor = txtValue.BackColor
        'RE: Cos the colour is the same it wont show up as being selected.. 

        bmbuffer = New Bitmap(Me.Width, Me.Height)
        keyindex = 0
        ' Matches no digit 0–9, so the first numpad press always starts a new character.
        lastkeydata = &H3E7
        temperror = ""
        timerShowError.Interval = 3000
        timerRFIDSymbolFlash.Interval = 500
        timerRFIDSymbolFlash.Enabled = alphain.allowrfid
        timerRFID.Enabled = alphain.allowrfid
        ' Clears any pending RFID reads and the logged-in flag before polling starts, so only a
        ' card presented while this dialog is open can complete it.
        If alphain.allowrfid Then
            Call rfidpurge()
            alphain.loggedinrfid = False
            rfidflashingframe = 0
        End If

        screenchanged(Me.picboxHeaderInfo, Me.headerbitmap, Me.labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(Me.timerIdleExit, 0)
        ' The starting text stays "default" until the first key replaces it.
        defaulttext = True
    End Sub

    Private Sub frmOBDAREX_AlphaEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        updatescreen()
    End Sub

    ''' <summary>
    ''' Redraws the whole screen into bmbuffer, then copies it to the form through the field g. The
    ''' local g here draws only on the buffer. The character strip appears only while
    ''' timerKeyTimeout is running, that is, while a multi-tap character is still pending.
    ''' </summary>
    Public Sub updatescreen()
        Dim g As Graphics = Graphics.FromImage(bmbuffer)

        g.Clear(backgroundcolour)
        drawmenuframe(g, True)

        Dim Posit As New Rectangle(paneltxtValueBack.Left - 3, paneltxtValueBack.Top - 3, _
            paneltxtValueBack.Width + 5, paneltxtValueBack.Height + 5)

        drawRoundedBox(g, Posit, stdpen, stdinvbrush)

        ' currentkeydata + 48 turns the digit into its ASCII code, which dispKeyOptions converts
        ' back into a row.
        If timerKeyTimeout.Enabled Then dispKeyOptions(CByte(currentkeydata + 48), keyindex, g)

        ' The note area appears if either a note or an error exists, and the error takes priority.
        ' The heading also switches to the error name from lang.names.
        If alphain.note <> "" Or temperror <> "" Then
            Dim tempFont As New Font(stdfontface, 12, FontStyle.Regular)
            Dim notetext As String = lang.names(126)
            If temperror <> "" Then notetext = lang.names(322)
            g.DrawString(notetext, tempFont, stdbrushblack, 24, 177)
            Dim strsize As SizeF
            strsize = g.MeasureString(notetext, tempFont)
            g.DrawLine(stdpen, 32 + strsize.Width, 188, 460, 188)
            Dim myrectangle As New Rectangle(46, 199, 396, 22)
            ' When the case tab is shown, the text rectangle begins 8 pixels right of soft key C's
            ' left edge instead of at the fixed position.
            If alphain.allowcase Then myrectangle = New Rectangle(Me.picboxSoftC.Left + 8, 199, screenwidth - (Me.picboxSoftC.Left + 8), 22)
            If temperror <> "" Then
                g.DrawString(temperror, tempFont, stdbrushblack, myrectangle)
            Else
                g.DrawString(alphain.note, tempFont, stdbrushblack, myrectangle)
            End If
            tempFont.Dispose()
        End If

        If alphain.allowcase Then
            dispCaseIcon(g)
        End If

        If alphain.allowrfid Then
            Call drawRFIDSymbol(g)
        End If

        If alphain.shownetworkicon <> classalphain.enumnetworkicon.none Then
            Call drawNetworkSymbol(g, alphain.shownetworkicon)
        End If

        Me.g.DrawImage(bmbuffer, 0, 0)
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Handles multi-tap entry on numpad digits. The same digit pressed again while timerKeyTimeout
    ''' is running replaces the last character with the next one in the row. A different digit
    ''' appends a new character. Each digit press restarts the timeout and held timers.
    ''' </summary>
    Private Sub txtValue_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtValue.KeyDown
        Dim change As Boolean
        Dim somevalue As String
        ' Read before the timer is stopped: it tells whether a character from the previous press
        ' is still pending.
        Dim startneeded As Boolean = timerKeyTimeout.Enabled
        Dim strTempString As String = txtValue.Tag


        timerKeyTimeout.Enabled = False
        timerKeyHeld.Enabled = False
        menus.kickIdleExit(Me.timerIdleExit)

        If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then
            currentkeydata = e.KeyValue - Keys.NumPad0
            ' Advances to the next non-zero column, wrapping at 13. Key 2 cycles A → B → C → 2 →
            ' A.
            If currentkeydata = lastkeydata Then
                Do
                    keyindex = keyindex + 1
                    If keyindex = 13 Then keyindex = 0
                Loop While keyoptions(currentkeydata, keyindex) = 0
            Else
                keyindex = 0
                change = True
            End If

            ' And binds tighter than Or: the last character is dropped if a same-key repeat is
            ' replacing it, or if the text is already at maxtextlen, so a full entry overwrites
            ' its last character instead of growing.
            If startneeded And Not change Or strTempString.Length = alphain.maxtextlen Then
                If strTempString <> "" Then
                    strTempString = strTempString.Substring(0, strTempString.Length - 1)
                End If
            End If

            ' The first keystroke discards the highlighted starting text and restores normal
            ' colours.
            If defaulttext Then
                Me.txtValue.BackColor = backgroundcolour
                Me.txtValue.ForeColor = Color.Black
                Me.paneltxtValueBack.BackColor = txtValue.BackColor
                strTempString = ""
                defaulttext = False
            End If

            somevalue = Chr(keyoptions(currentkeydata, keyindex))
            If alphain.lcase Then
                strTempString = strTempString & somevalue.ToLower
            Else
                strTempString = strTempString & somevalue
            End If

            Me.txtValue.Tag = strTempString
            ' curpos is the index of the character just typed, so a reveal-last-character entry
            ' type shows it while the rest stays masked.
            Me.txtValue.Text = formatentry(strTempString, strTempString.Length - 1, True)
            Me.txtValue.SelectionStart = strTempString.Length - 1

            timerKeyTimeout.Enabled = True
            timerKeyHeld.Enabled = True

            updatescreen()
            nokeypress = True
            ' Saved only after the comparison above, so that the next press is compared with this
            ' one.
            lastkeydata = e.KeyCode - Keys.NumPad0
        Else
            nokeypress = False
            ' Any other key while a character is pending commits it at once, as if the timeout had
            ' expired.
            If startneeded Then timerKeyTimeout_Tick(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Ends the multi-tap window: hides the character strip, redisplays the text fully masked with
    ''' the caret at the end, and sets lastkeydata to a non-digit so the next press of the same key
    ''' starts a new character.
    ''' </summary>
    Private Sub timerKeyTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeyTimeout.Tick
        timerKeyTimeout.Enabled = False
        updatescreen()
        Dim strTempString As String = txtValue.Tag
        'engage the cursor displayed at the end.
        Me.txtValue.Text = formatentry(strTempString, 0, False)
        Me.txtValue.SelectionStart = txtValue.Text.Length
        keyindex = 0
        lastkeydata = 99
    End Sub

    ''' <summary>
    ''' Fires only if the digit key is still held through the interval, because txtValue_KeyUp stops
    ''' it. It replaces the just-typed character with column 12 of the row, the digit itself, and
    ''' leaves keyindex at 12 so a further tap wraps to column 0.
    ''' </summary>
    Private Sub timerKeyHeld_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeyHeld.Tick
        timerKeyHeld.Enabled = False
        Dim strTempString As String = txtValue.Tag
        keyindex = 12
        strTempString = strTempString.Substring(0, strTempString.Length - 1)
        strTempString = strTempString & Chr(keyoptions(currentkeydata, keyindex))
        txtValue.Tag = strTempstring
        Me.txtValue.Text = formatentry(strTempString, strTempstring.Length - 1, True)
        txtValue.SelectionStart = txtValue.Text.Length - 1
        updatescreen()
    End Sub

    ''' <summary>
    ''' After the idle exit is reported to menus, the dialog closes as if soft key A had been
    ''' pressed.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        Call Me.picboxSoftA_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Clears the minimum-length error after its 3-second display. Refresh repaints, and the Paint
    ''' handler redraws without the error.
    ''' </summary>
    Private Sub timerShowError_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerShowError.Tick
        timerShowError.Enabled = False
        temperror = ""
        Me.Refresh()
    End Sub

    Private Sub txtValue_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtValue.KeyUp
        If timerKeyHeld.Enabled Then timerKeyHeld.Enabled = False
    End Sub

    ''' <summary>
    ''' Accepts printable keys from a fixed allowed set and appends them. Every key is marked
    ''' handled, so characters outside the set never reach the text box.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim str As String
        Dim stra As String
        Dim pos As Integer
        If alphain.allowfilerestricted Then
            ' The wider set is used when allowfilerestricted is set; otherwise a shorter list
            ' applies.
            str = "abcdefghijklmnopqrstuvwxyz.,;:#!'" & """" & "£€$%^&*?()[]<>{}/0123456789+-=_@ "
        Else
            str = "abcdefghijklmnopqrstuvwxyz.,;#!'$%^&()[]{}0123456789+-=_@ "
        End If
        ' Adding an uppercase copy admits capitals. Digits and symbols are unchanged by ToUpper,
        ' so their duplicates have no effect on IndexOf.
        If alphain.allowcase Then str = str + str.ToUpper

        menus.kickIdleExit(Me.timerIdleExit)

        ' Swallows the KeyPress produced by a numpad digit, which txtValue_KeyDown has already
        ' handled.
        If nokeypress Then
            e.Handled = True
            Exit Sub
        End If

        e.Handled = True
        pos = str.IndexOf(e.KeyChar)

        If pos < 0 Then Exit Sub
        stra = e.KeyChar

        ' At maxtextlen further characters are dropped. While the starting text is still default,
        ' a new character replaces it, so the limit does not block it. Text and Tag have equal
        ' length because formatentry only masks.
        If txtValue.Text.Length >= alphain.maxtextlen And Not defaulttext Then stra = ""

        If stra <> "" Then
            If defaulttext Then
                Me.txtValue.BackColor = backgroundcolour
                Me.txtValue.ForeColor = Color.Black
                Me.paneltxtValueBack.BackColor = txtValue.BackColor
                Me.txtValue.Tag = stra
                defaulttext = False
            Else
                Me.txtValue.Tag = CStr(Me.txtValue.Tag) & stra
            End If

            ' The character just added is the last one, so its index is the new length minus
            ' one. For example, "ab" becomes "abc" with curpos 2.
            Me.txtValue.Text = formatentry(Me.txtValue.Tag, CStr(Me.txtValue.Tag).Length - 1, True)
            Me.txtValue.SelectionStart = txtValue.Text.Length
        End If

    End Sub

    ''' <summary>
    ''' Maps F1–F4, Escape and Enter to the press half of soft keys A–D, which only changes the
    ''' button colour. The action runs on KeyUp. Left, Right, Home and End are marked handled so the
    ''' caret stays put.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        keydownvalue = e.KeyValue
        menus.kickIdleExit(Me.timerIdleExit)


        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                Call picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                Call picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, Nothing)
            Case Keys.Left, Keys.Right, Keys.Home, Keys.End
                e.Handled = True
            Case Else
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        menus.kickIdleExit(Me.timerIdleExit)

        ' Acts only when the released key matches the last KeyDown. Up triggers B and Down or Back
        ' trigger C on release, without the pressed-colour step.
        If keydownvalue = e.KeyValue Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Call picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up
                    Call picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down, Keys.Back
                    Call picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    Call picboxSoftD_MouseUp(sender, Nothing)
                Case Else
            End Select
        End If
    End Sub

#End Region

#Region " Soft Keys Clicks "

    ''' <summary>
    ''' Quits: records the quit action, stops the polling timers and sets DialogResult to Cancel,
    ''' which ends the modal dialog.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        alphain.action = classalphain.alphainaction.quit
        timerRFID.Enabled = False
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' With allowcase, toggles the upper or lower case used for new characters. Otherwise, when
    ''' showchange is set, it accepts the text like soft key D but records the change action. If no
    ''' change was recorded, the dialog stays open and the multi-tap state is reset.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim blankuppercase As String
        Dim action As Boolean
        Dim tempstr As String

        menus.kickIdleExit(Me.timerIdleExit)

        If alphain.allowcase Then
            If alphain.lcase Then
                alphain.lcase = False
            Else
                alphain.lcase = True
            End If
        Else

            If alphain.showchange Then
                action = True
                ' Empty text passes only when allownull is set; text made only of spaces never
                ' passes.
                If Me.txtValue.Text = "" Then
                    If alphain.allownull = False Then action = False
                Else
                    blankuppercase = New String(" "c, Me.txtValue.Text.Length)
                    If Me.txtValue.Text = blankuppercase Then action = False
                End If

                If action = True Then
                    alphain.text = Me.txtValue.Tag
                    alphain.action = classalphain.alphainaction.change
                End If


            End If
        End If

        If alphain.action = classalphain.alphainaction.change Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            If txtValue.Text <> "" Then Me.txtValue.SelectionStart = Me.txtValue.Text.Length
            lastkeydata = 999
            keyindex = 0
            timerKeyTimeout.Enabled = False
            updatescreen()
        End If
    End Sub

    ''' <summary>
    ''' Backspace. If the text is still shown highlighted (black background from GotFocus), the
    ''' whole starting text is cleared. Otherwise the last character is removed. The pending
    ''' multi-tap character is committed first by stopping its timer.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim strTempString As String
        menus.kickIdleExit(Me.timerIdleExit)

        timerKeyTimeout.Enabled = False
        updatescreen()
        strTempString = txtValue.Tag
        If strTempString <> "" Then
            If txtValue.BackColor = Color.Black Then
                txtValue.BackColor = backgroundcolour
                txtValue.ForeColor = Color.Black
                Me.paneltxtValueBack.BackColor = txtValue.BackColor
                strTempString = ""
            Else
                strTempString = strTempString.Substring(0, strTempString.Length - 1)
            End If
            txtValue.Tag = strTempString
            txtValue.Text = formatentry(strTempString, strTempstring.Length - 1, False)
            txtValue.SelectionStart = txtValue.Text.Length
            keyindex = 0
            lastkeydata = 999
        End If
    End Sub

    ''' <summary>
    ''' Validates and accepts the entry. Empty text needs allownull, text of only spaces is
    ''' rejected, and text shorter than mintextlen shows an error. On success the text and the enter
    ''' action go to alphain and the dialog closes with OK.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim action As Boolean
        Dim blankuppercase As String

        menus.kickIdleExit(Me.timerIdleExit)

        action = True
        If txtValue.Text = "" Then
            If alphain.allownull = False Then
                action = False
            End If
        Else
            blankuppercase = New String(" "c, txtValue.Text.Length)
            If CStr(txtValue.Tag) = blankuppercase Then
                action = False
            End If
            If txtValue.Text <> "" Then
                If txtValue.Text.Length < alphain.mintextlen Then
                    action = False
                    temperror = lang.dialogs(666)
                    Me.Refresh()
                    ' Disabling and then re-enabling the timer restarts its 3-second countdown
                    ' when the error is shown again.
                    timerShowError.Enabled = False
                    timerShowError.Enabled = True
                End If
            End If
        End If

        ' Trimming happens only after validation. For example, "ab  " passes the checks above and
        ' is stored as "ab".
        If action And alphain.trimtrailingspaces Then
            If CStr(txtValue.Tag) <> "" Then
                If CStr(txtValue.Tag).Last = " " Then
                    txtValue.Tag = CStr(txtValue.Tag).TrimEnd(" "c)
                End If
            End If
        End If

        If action Then
            alphain.text = Me.txtValue.Tag
            alphain.action = classalphain.alphainaction.enter
            timerRFID.Enabled = False
            timerUpdateHeader.Enabled = False
            timerIdleExit.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' On rejection the entry stays open: the multi-tap state resets and the text is
            ' redrawn fully masked.
            keyindex = 0
            lastkeydata = 999
            Me.txtValue.Text = formatentry(txtValue.Tag, 0, False)
            timerKeyTimeout.Enabled = False
            updatescreen()
        End If
    End Sub

#End Region

#Region " Soft Keys "

#Region " A-A-A "

    ''' <summary>
    ''' The press half of soft key A only kicks the idle timer and shows the pressed colour; the
    ''' MouseUp handler runs the action.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The label text comes from lang.keyrefs. The same pattern is used for each soft key.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub
#End Region

#Region " B-B-B "

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    ''' <summary>
    ''' B shows the case label when allowcase is set, the change label when showchange is set, and
    ''' no label otherwise.
    ''' </summary>
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        If alphain.allowcase = True Then
            drawbutton(lang.keyrefs(14), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        Else
            If alphain.showchange = True Then
                drawbutton(lang.keyrefs(27), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
            End If
        End If

    End Sub

#End Region

#Region " C-C-C "

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(15), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

#Region " D-D-D "

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(10), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

#End Region

#Region " Title "

    ''' <summary>
    ''' Redraws the header into headerbitmap on each tick and assigns it to picboxHeaderInfo.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, alphain.title, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' When starting text exists it is shown inverted, black on white. picboxSoftC_Click detects
    ''' this state through the black BackColor.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        Me.labTitle.Text = alphain.title
        If alphain.text <> "" Then
            Me.txtValue.BackColor = Color.Black
            Me.txtValue.ForeColor = Color.White
        Else
            Me.txtValue.BackColor = backgroundcolour
            Me.txtValue.ForeColor = Color.Black
        End If
        txtValue.SelectionStart = txtValue.Text.Length

        Me.paneltxtValueBack.BackColor = txtValue.BackColor
    End Sub

    ''' <summary>
    ''' When the title is measured wider than the label, it calls trimstring with a limit 2 pixels
    ''' under the label width and "..." as the suffix.
    ''' </summary>
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            Call trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
    End Sub

    Private Sub labTitle_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.ParentChanged

    End Sub

    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.TextChanged
    End Sub

#End Region

    ''' <summary>
    ''' Polls the RFID reader. The timer is stopped during the poll and restarted unless a tag
    ''' matched, so ticks never overlap and polling ends once the dialog has a result.
    ''' </summary>
    Private Sub timerRFID_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerRFID.Tick
        Dim TagLen As Integer
        Dim Data(15) As Byte
        Dim idxCard As Integer
        Dim tagstring As String
        Dim memby As Integer

        timerRFID.Enabled = False

        If RFID_Status() <> 0 Then
            RFID_Read(17, Data)
            ' Builds the tag string from Data using convertarrayofbytestostring with arguments 1
            ' and 10.
            tagstring = convertarrayofbytestostring(Data, 1, 10)
            memby = 0
            users.findtagid(tagstring, memby, True)
            ' findtagid fills memby with a one-based match, where 0 means no member; it is reduced
            ' to a zero-based member index before use.
            If memby > 0 Then
                memby = memby - 1

                users.loggedin = memby
                ' A matched card fills in the member's name as the entry and closes the dialog as
                ' an enter action, with loggedinrfid recording the source.
                alphain.text = users.member(memby).name
                alphain.loggedinrfid = True
                alphain.action = classalphain.alphainaction.enter
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If Me.DialogResult <> Windows.Forms.DialogResult.OK Then timerRFID.Enabled = True
    End Sub

    Private Sub timerRFIDSymbolFlash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerRFIDSymbolFlash.Tick
        ' XOR with 1 flips the frame between 0 and 1; the symbol is drawn straight onto the form.
        rfidflashingframe = rfidflashingframe Xor 1
        drawRFIDSymbol(g)
    End Sub

    Private Sub drawRFIDSymbol(ByRef g As Graphics)
        Dim rec As Rectangle
        Dim RectSrc As Rectangle
        ' Frame 0 takes the source at x 25 and frame 1 at x 50, both at y 51 and 25×17 pixels in
        ' size.
        RectSrc = New Rectangle((1 + rfidflashingframe) * 25, 51, 25, 17)
        rec = New Rectangle(28, 57, 25, 17)
        g.DrawImage(My.Resources.bm_RFIDsymbolsSmall, rec, RectSrc, GraphicsUnit.Pixel)
    End Sub

    Private Sub drawNetworkSymbol(ByRef g As Graphics, ByVal networksymbol As classalphain.enumnetworkicon)
        Dim updown, downdown As Byte
        Dim rectsrc As Rectangle, rec As Rectangle
        ' Bit 2 of the icon value selects the source row and bit 4 the column. For example, a
        ' value of 6 gives row 1 and column 1, so the source rectangle is 29,19.
        updown = (networksymbol And 2) / 2
        downdown = (networksymbol And 4) / 4
        rectsrc = New Rectangle(downdown * 29, updown * 19, 29, 19)
        rec = New Rectangle(59, 56, 29, 19)
        g.DrawImage(My.Resources.bm_networkicons, rec, rectsrc, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Stops every timer so that none ticks against the closing form.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerIdleExit.Enabled = False
        timerKeyHeld.Enabled = False
        timerKeyTimeout.Enabled = False
        timerRFID.Enabled = False
        timerRFIDSymbolFlash.Enabled = False
        timerUpdateHeader.Enabled = False
        timerShowError.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns the display form of text: unchanged for entry type 0 and '*' for each character
    ''' otherwise. For reveal-last-character types with allowdisplastchr, it shows the one character
    ''' at curpos. Output length always equals input length, and empty text is returned as is.
    ''' </summary>
    Private Function formatentry(ByVal text As String, ByVal curpos As Integer, ByVal allowdisplastchr As Boolean) As String
        Dim Final As String
        Final = text

        If (text.Length = 0) Then Return text

        Select Case alphain.entrytype
            Case 0
            Case Else
                Final = New String("*"c, text.Length)
        End Select

        If alphain.entrytype = classalphain.enumentrytypes.reveallastchr And allowdisplastchr Then
            ' A single character is shown unmasked.
            If text.Length = 1 Then Return text
            ' For "abc", curpos 2 gives "**c". curpos 3 (equal to the length) also reveals the
            ' last character, while curpos 1 gives "*b*".
            If curpos = text.Length - 1 Then
                Final = Final.Substring(0, curpos) + text.Substring(curpos, 1)
            ElseIf curpos = text.Length Then
                Final = Final.Substring(0, curpos - 1) + text.Substring(curpos - 1, 1)
            Else
                Final = Final.Substring(0, curpos) + text.Substring(curpos, 1) + Final.Substring(curpos + 1)

            End If


        End If

        Return Final

    End Function

#End Region

End Class
