''' <summary>
''' Modal PIN entry screen: digits typed on the keyboard build up enteredpin to a length cap, and
''' the screen shows them as centred asterisks. Four soft buttons, reachable by mouse or by
''' function, arrow, Escape, Back and Enter keys, quit, clear, request a change or accept. Callers
''' set the public fields (pinlen, title, caption, the allow and show flags) before showing the
''' form, then read result, enteredpin and loggedinrfid once it closes with a DialogResult. When
''' RFID is allowed, one timer polls the reader and accepts the matched user's stored PIN, while
''' another blinks a reader symbol drawn into the same buffer bitmap as the asterisks. An idle
''' timer, restarted on key events and button presses, ends the screen as a quit.
''' </summary>
Public Class frm_UIPasswordEntry
    Public enteredpin As String
    Public pinlen As Byte
    Public title As String
    Public caption As String
    ''' <summary>
    ''' Load sets this to quit, so any close that does not pass through soft button C, soft button D
    ''' or an RFID match reports quit.
    ''' </summary>
    Public result As passwordentryresult
    Public allowoverride As Boolean
    Public showchange As Boolean
    Public allowrfid As Boolean
    ''' <summary>
    ''' True only after an RFID tag matched a user, in which case enteredpin holds that user's
    ''' stored PIN rather than keypad input.
    ''' </summary>
    Public loggedinrfid As Boolean
    ''' <summary>
    ''' Is 0 normally and 1 once the Left/Right marker has been inserted; it widens the length cap
    ''' by 2 and removes one character from the asterisk count.
    ''' </summary>
    Private override As Byte
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' Shared surface for DrawPIN and the flash timer, created in Load at the PIN box's size before
    ''' the first DrawPIN call.
    ''' </summary>
    Private bmbuffer As Bitmap
    ''' <summary>
    ''' Toggles between 0 and 1 to pick which symbol frame drawRFIDSymbol copies.
    ''' </summary>
    Private rfidflashingframe As Byte
    Public headercolour As Color

    Private WithEvents timerRFIDSymbolFlash As New Timer
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Holds the KeyValue of the last accepted KeyDown; KeyUp fires a soft button only for the same
    ''' key.
    ''' </summary>
    Dim keydownvalue As Integer

    Dim swSinceLoaded As New Stopwatch
    ''' <summary>
    ''' Set when a key arrives within 100 ms of Load, for example one still held from the previous
    ''' screen, so that its KeyUp is swallowed instead of pressing a button.
    ''' </summary>
    Dim keyuplockout As Boolean = False

    Private Sub frm_UIPasswordEntry_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Runs on every activation, so returning to the form always starts with an empty PIN and
        ' no override.
        enteredpin = ""
        override = 0

    End Sub

    Private Sub frm_UIPasswordEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.DialogResult = Windows.Forms.DialogResult.None   'and keeps its last result under Mono

        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = globals.backgroundcolour


        Label1.Font = globals.stdfontbold
        Label1.Text = caption
        timerRFID.Enabled = allowrfid
        loggedinrfid = False
        enteredpin = ""
        result = passwordentryresult.quit

        setuptext(True)

        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        globals.menus.setupIdleExit(timerIdleExit, 0)

        bmbuffer = New Bitmap(picEnteredPIN.Width, picEnteredPIN.Height)

        timerRFIDSymbolFlash.Interval = 500
        timerRFIDSymbolFlash.Enabled = allowrfid
        If allowrfid Then
            ' Clears the reader so a tag presented before this screen opened is not accepted.
            globals.rfidpurge()
            rfidflashingframe = 0
        End If

        DrawPIN()

        ' Matches none of A to D, so a MouseUp without a MouseDown on this screen does nothing.
        softKeyDown = "-"
        keyuplockout = False

        swSinceLoaded.Reset()
        swSinceLoaded.Start()

    End Sub


    Public Sub setuptext(Optional ByVal init As Boolean = False)

        labTitle.Font = globals.stdfont
        labTitle.Text = title


    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        globals.menus.kickIdleExit(timerIdleExit)

        ' And if it is a numeric?
        Dim validkeys As String = "0123456789"
        If validkeys.IndexOf(e.KeyChar) <> -1 Then
            ' With pinlen 4, the cap is 4 digits; after an override the cap is 6 characters, and
            ' the "*" marker takes one of them, leaving room for 5 digits.
            If (enteredpin.Length) < (pinlen + override * 2) Then
                enteredpin = enteredpin & e.KeyChar
                DrawPIN()
            End If
        End If

    End Sub

    Public buttonheld As Boolean
    Friend softKeyDown As Char

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        globals.menus.kickIdleExit(timerIdleExit)

        ' Once lockout is set, further KeyDowns are ignored until a KeyUp clears it.
        If swSinceLoaded.ElapsedMilliseconds < 100 Or keyuplockout Then
            keyuplockout = True
        Else
            keydownvalue = e.KeyValue
            ' Synthetic left-button args let keys reuse the mouse handlers, which ignore the
            ' coordinates.
            Dim mouseargs As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseDown(sender, mouseargs)
                Case Keys.F2, Keys.Up, Keys.Back
                    picboxSoftB_MouseDown(sender, mouseargs)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseDown(sender, mouseargs)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseDown(sender, mouseargs)
            End Select
        End If
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        globals.menus.kickIdleExit(timerIdleExit)

        If keyuplockout Then
            keyuplockout = False
        Else
            If keydownvalue = e.KeyValue Then
                Dim mouseargs As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

                ' When buttonheld has been set, the next matching KeyUp is consumed only to clear
                ' it.
                If Not buttonheld Then
                    Select Case e.KeyCode
                        Case Keys.F1, Keys.Escape
                            picboxSoftA_MouseUp(sender, mouseargs)
                        Case Keys.F2, Keys.Up, Keys.Back
                            picboxSoftB_MouseUp(sender, mouseargs)
                        Case Keys.F3, Keys.Down
                            picboxSoftC_MouseUp(sender, mouseargs)
                        Case Keys.F4, Keys.Enter
                            picboxSoftD_MouseUp(sender, mouseargs)

                        Case Keys.Left, Keys.Right
                            ' Allowed only on an empty PIN, so the "*" marker is always the first
                            ' character.
                            If enteredpin = "" And allowoverride Then
                                override = 1
                                enteredpin = enteredpin + "*"
                            End If
                    End Select
                Else
                    buttonheld = False
                End If
            End If
        End If

    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        result = passwordentryresult.quit
        Me.DialogResult = DialogResult.Cancel

    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        enteredpin = ""
        override = 0
        DrawPIN()

    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If globals.users.fastchange And showchange Then
            ' Requires an exact length, for example 4 digits when pinlen is 4 and no override is
            ' active.
            If enteredpin.Length = (pinlen + override * 2) Then
                result = passwordentryresult.change
                Me.DialogResult = DialogResult.OK
            End If
        End If
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' When allowoverride is set, any length (including none) is accepted; otherwise the length
        ' must equal the cap exactly.
        If allowoverride Or (enteredpin.Length = (pinlen + (override * 2))) Then
            result = passwordentryresult.enter
            Me.DialogResult = DialogResult.OK
        End If

    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)

        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' Acts only if this same button received the MouseDown, so dragging a press from one
        ' button to another triggers nothing.
        If softKeyDown = "A" Then
            picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
            picboxSoftA_Click(sender, e)
        End If
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)

        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If softKeyDown = "B" Then
            picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
            picboxSoftB_Click(sender, e)
        End If
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(globals.lang.keyrefs(9), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If softKeyDown = "C" Then
            picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
            picboxSoftC_Click(sender, e)
        End If
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

        ' Uses the same condition as picboxSoftC_Click, so the label is drawn only when the button
        ' can act.
        If globals.users.fastchange And showchange Then
            globals.drawbutton((globals.lang.keyrefs(27)), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If softKeyDown = "D" Then
            picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
            picboxSoftD_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(10), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.right)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header every tick using the current title text.
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        globals.menus.actionIdleExit()
        ' The click handler ignores its arguments, so Nothing is passed; the form closes as quit
        ' with Cancel.
        picboxSoftA_Click(Nothing, Nothing)
    End Sub


    Private Sub frm_UIPasswordEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        'Clear the background by filling with the background colour
        e.Graphics.Clear(Me.BackColor)

        globals.drawmenuframe(e.Graphics, True)

    End Sub


    Private Sub DrawPIN()

        Dim fnt As Font
        Dim stringoffset As Integer

        ' Centres the visible stars, which are 59 px apart. For example, a width of 300 with 4
        ' digits gives 150 - 118 = 32, so the stars sit at 32, 91, 150 and 209, and the result is
        ' rounded to Integer.
        stringoffset = (picEnteredPIN.Width / 2) - (((enteredpin.Length - override) * 59) / 2)

        Dim g As Graphics

        'Now write stuff to the picturebox so we can use it
        g = Graphics.FromImage(bmbuffer)
        g.Clear(globals.backgroundcolour)

        ' The font is created differently depending on the module type that the library reports.
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            fnt = globals.CreateFont("Tahoma", 84, CType(1, Microsoft.WindowsCE.Forms.LogFontWeight), Microsoft.WindowsCE.Forms.LogFontQuality.ClearType, False)
        Else
            fnt = New Font("Tahoma", 84, FontStyle.Bold)
        End If

        'One * for each entered character
        For i As Integer = 0 To enteredpin.Length - 1 - override
            ' An empty PIN makes the upper bound -1, so nothing is drawn, and the override marker
            ' is excluded from the count.
            g.DrawString("*", fnt, colourandconnect.stdbrushblack, (i * 59) + stringoffset, 0)
        Next

        fnt.Dispose()

        ' Redrawn here because g.Clear above wiped the symbol from the buffer.
        If allowrfid Then drawRFIDSymbol(g)

        g.Dispose()

        picEnteredPIN.Image = bmbuffer


    End Sub


    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFID.Tick
        ' Stops the timer while the reader is handled, so a slow read cannot overlap the next
        ' tick.
        timerRFID.Enabled = False

        If Declare_RFM340_DLL.RFID_Status() Then
            Dim tagid As String
            Dim userfound As Integer
            Dim userid(15) As Byte

            Call Declare_RFM340_DLL.RFID_Read(17, userid)

            ' Builds the tag string from part of the buffer that RFID_Read filled.
            tagid = globals.convertarrayofbytestostring(userid, 1, 10)

            userfound = -1

            Call globals.users.findtagid(tagid, userfound, True)

            ' A positive userfound is used as a one-based index, so 3 selects member(2); 0 or the
            ' initial -1 means no match.
            If userfound > 0 Then
                userfound = userfound - 1

                enteredpin = globals.users.member(userfound).pin

                'So we know not to save over the actual tag id
                loggedinrfid = True
                result = passwordentryresult.enter
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If

        ' Polling resumes unless a match has already closed the form.
        If Me.DialogResult <> Windows.Forms.DialogResult.OK Then
            timerRFID.Enabled = True
        End If

    End Sub

    Private Sub timerRFIDSymbolFlash_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFIDSymbolFlash.Tick

        Dim g As Graphics

        rfidflashingframe = rfidflashingframe Xor 1

        'Now write stuff to the picturebox so we can use it
        g = Graphics.FromImage(bmbuffer)

        ' The buffer is not cleared, so the stars stay and only the symbol area is overdrawn.
        drawRFIDSymbol(g)

        g.Dispose()

        picEnteredPIN.Image = bmbuffer

    End Sub


    Private Sub drawRFIDSymbol(ByRef g As Graphics)

        Dim dst As Rectangle
        Dim src As Rectangle

        ' Frame 0 copies x 25 to 49 and frame 1 copies x 50 to 74, both 17 px high starting at y
        ' 51 of the strip.
        src = New Rectangle((1 + rfidflashingframe) * 25, (17 * 3), 25, 17 * 1)
        dst = New Rectangle(28, 0 * 17, 25, 17)
        g.DrawImage(My.Resources.bm_RFIDsymbolsSmall, dst, src, GraphicsUnit.Pixel)

    End Sub

    Private Sub frm_UIPasswordEntry_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Close the timers down
        timerUpdateHeader.Enabled = False
        ' Stops every timer so that none fires against the form after it closes.
        timerRFID.Enabled = False
        timerRFIDSymbolFlash.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

End Class
