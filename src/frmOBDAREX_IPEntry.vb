''' <summary>
''' Provides a modal form for editing a four-part IPv4 address held in the shared ipaddressin
''' object, driven by four soft keys that can be pressed with the mouse or with function and
''' navigation keys. Load splits the current address into four text boxes, and initdisplay selects
''' the first one. Digits go through the form's KeyPress handler, which replaces a highlighted
''' field, moves to the next field once three digits form a valid byte, and tries to finish when the
''' fourth field fills. entryindex tracks the active field and drives the highlight, the text box
''' and panel lookups, and the outline drawn in Paint. On finishing, updateipaddress writes a new
''' IPAddress back to ipaddressin.address, while ipaddressin.action and DialogResult tell the caller
''' whether entry ended or was quit; the idle timer quits on its own.
''' </summary>
Public Class frmOBDAREX_IPEntry
    ''' <summary>
    ''' Backing image for the header strip, 480 pixels wide; timerUpdateHeader redraws into it and
    ''' reassigns it to picboxHeaderInfo on each tick.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Form-level Graphics created at construction; Load replaces it because the window differs
    ''' when the form is shown again, and the Disposed handler releases the last one.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Declared WithEvents so timerIdleExit_Tick is wired to it; menus.setupIdleExit configures it
    ''' in Load.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    Dim state As classnumin.states = classnumin.states.negative   '  on negative entry state means first character will set the negative state
    Public minst As classnumin.states = classnumin.states.negative
    Public maxst As classnumin.states = classnumin.states.negativeexp
    ''' <summary>
    ''' Index 0 to 3 of the field being edited. It picks the highlighted text box and the outlined
    ''' panel, and it decides whether soft key C advances or finishes. KeyPress briefly lets it
    ''' reach 4.
    ''' </summary>
    Public entryindex As Integer = 0
    ''' <summary>
    ''' The address at Load time, split at the dots, kept so soft key B can restore the original
    ''' values.
    ''' </summary>
    Dim addressarray() As String
    ''' <summary>
    ''' Letter of the soft key last pressed, set by each MouseDown handler.
    ''' </summary>
    Friend softKeyDown As Char

    Private Sub frmOBDAREX_IPEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Disposing before recreating releases the Graphics made for the form's previous window.
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        Dim smallfont As New Font(stdfontface, 12, Drawing.FontStyle.Regular)

        ' now layout the screen
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour
        ' Splitting the dotted text gives one string per field. initdisplay reads indices 0 to 3,
        ' so the address must have at least four dot-separated parts, as an IPv4 address does.
        addressarray = ipaddressin.address.ToString.Split(CChar("."))
        labTitle.Text = ipaddressin.title 'tag
        labTitle.Font = stdfont
        labCaption.Text = ipaddressin.caption 'tag
        labCaption.Font = stdfont
        labNote.Text = ipaddressin.note 'tag
        labNote.Font = smallfont
        ' The note caption and its picture are shown only when there is a note to show.
        labNoteCaption.Visible = (ipaddressin.note <> "") 'tag
        labNoteCaption.Text = lang.names(126)
        labNoteCaption.Font = smallfont
        PictureBox1.Visible = (ipaddressin.note <> "") 'tag

        entryindex = 0
        initdisplay()
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        ' The header starts refreshing here; every exit path disables this timer along with
        ' timerIdleExit.
        timerUpdateHeader.Enabled = True

        Dim m As classmenu = menus
        m.setupIdleExit(timerIdleExit, 0)    ' restart so that handler gets called

    End Sub

    ''' <summary>
    ''' Resets the fields to the address captured at Load, discarding any edits, and selects field
    ''' 0. Refresh repaints the form so the outline from Paint moves to the first field.
    ''' </summary>
    Private Sub initdisplay()

        entryindex = 0

        txtAddress0.Text = addressarray(0)
        txtAddress1.Text = addressarray(1)
        txtAddress2.Text = addressarray(2)
        txtAddress3.Text = addressarray(3)
        highlightvalue(entryindex)
        txtAddress0.Focus()
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Shows the chosen field white on black, including its panel, and returns the other three to
    ''' the form colours. An index outside 0 to 3 leaves no field highlighted. KeyPress also reads
    ''' the black background as a mark that the next digit replaces the field's text.
    ''' </summary>
    Private Sub highlightvalue(ByVal index As Integer)

        If index = 0 Then
            txtAddress0.BackColor = Color.Black
            txtAddress0.ForeColor = Color.White
            paneltxtAddress0.BackColor = Color.Black
        Else
            txtAddress0.BackColor = Me.BackColor
            txtAddress0.ForeColor = Color.Black
            paneltxtAddress0.BackColor = Me.BackColor
        End If

        If index = 1 Then
            txtAddress1.BackColor = Color.Black
            txtAddress1.ForeColor = Color.White
            paneltxtAddress1.BackColor = Color.Black
        Else
            txtAddress1.BackColor = Me.BackColor
            txtAddress1.ForeColor = Color.Black
            paneltxtAddress1.BackColor = Me.BackColor
        End If

        If index = 2 Then
            txtAddress2.BackColor = Color.Black
            txtAddress2.ForeColor = Color.White
            paneltxtAddress2.BackColor = Color.Black
        Else
            txtAddress2.BackColor = Me.BackColor
            txtAddress2.ForeColor = Color.Black
            paneltxtAddress2.BackColor = Me.BackColor
        End If

        If index = 3 Then
            txtAddress3.BackColor = Color.Black
            txtAddress3.ForeColor = Color.White
            paneltxtAddress3.BackColor = Color.Black
        Else
            txtAddress3.BackColor = Me.BackColor
            txtAddress3.ForeColor = Color.Black
            paneltxtAddress3.BackColor = Me.BackColor
        End If

    End Sub

    ''' <summary>
    ''' Converts the four fields with strtobyte and stops at the first failure. Only when every
    ''' field parses is a new IPAddress built from the four bytes and stored in ipaddressin.address.
    ''' Otherwise the shared address keeps its old value and False is returned. Example: fields 192,
    ''' 168, 1 and 300 fail at the fourth field and give False.
    ''' </summary>
    Function updateipaddress() As Boolean
        Dim addressbyte(3) As Byte
        Dim success As Boolean

        success = strtobyte(txtAddress0.Text, addressbyte(0))
        If success Then success = strtobyte(txtAddress1.Text, addressbyte(1))
        If success Then success = strtobyte(txtAddress2.Text, addressbyte(2))
        If success Then success = strtobyte(txtAddress3.Text, addressbyte(3))
        If success Then
            Dim tempad As System.Net.IPAddress
            Try
                tempad = New System.Net.IPAddress(addressbyte)
                ipaddressin.address = tempad
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' CByte throws for text that is empty, not numeric, or outside 0 to 255, so the Try turns any
    ''' such field into False. On success, outbyte holds the value.
    ''' </summary>
    Function strtobyte(ByVal instring As String, ByRef outbyte As Byte) As Boolean
        ' all this does is checks to make sure string is good
        Try
            outbyte = CByte(instring)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Redraws the header on every tick so its contents stay current while the form is open.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

#Region "programmed button presses...in the case of timer events"

    ''' <summary>
    ''' When idle time runs out, menus is told first, and then the form quits exactly as soft key A
    ''' does, with a Cancel result.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)

    End Sub

#End Region

#Region "picboxSoftA"


    ''' <summary>
    ''' Quit: records the quit action for the caller and sets Cancel, which ends a modal ShowDialog.
    ''' Both timers are stopped so they do not tick after the form closes.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        ipaddressin.action = classipaddressin.ipaddressinaction.quit
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

    Private Sub picboxSoftA_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


#End Region

#Region "picboxSoftB "

    ''' <summary>
    ''' Reset key: restores the original address into all four fields and returns to field 0.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.kickIdleExit(timerIdleExit)
        initdisplay()

    End Sub

    Private Sub picboxSoftB_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


#End Region

#Region "picboxSoftC"

    ''' <summary>
    ''' Next/enter key. On fields 0 to 2, a non-empty field holding a valid byte moves entry to the
    ''' next field with the caret at its end. An invalid value such as 300 is replaced with 255
    ''' instead, and an empty field leaves everything unchanged. On field 3, any non-empty text ends
    ''' entry with OK.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' lets first kick the idle time
        menus.kickIdleExit(timerIdleExit)

        ' find the active textbox
        Dim acttxt As TextBox = returnactivetxt(entryindex)
        Dim dummyb As Byte
        Dim acttxt1 As TextBox

        ' assume down key is always enabled
        If entryindex < 3 Then
            ' down key taking it on to next digit if current is complete
            If acttxt.Text <> "" Then
                ' make sure current is complete 
                Dim iscomplete As Boolean
                iscomplete = strtobyte(acttxt.Text, dummyb)
                If iscomplete Then
                    entryindex += 1
                    highlightvalue(entryindex)
                    acttxt1 = returnactivetxt(entryindex)
                    Me.Refresh()
                    acttxt1.Focus()
                    acttxt1.SelectionStart = acttxt1.Text.Length
                Else
                    ' make last field default values
                    acttxt.Text = "255"
                    acttxt.SelectionStart = acttxt.Text.Length
                End If
            End If

        Else    'ie at the last entryindex=3
            ' enter key OK if we have already entered a valid IP address
            If acttxt.Text <> "" Then
                ' If a field fails to parse, ipaddressin.address keeps its previous value while
                ' the action is still set to enter.
                updateipaddress()
                ipaddressin.action = classipaddressin.ipaddressinaction.enter
                timerUpdateHeader.Enabled = False
                timerIdleExit.Enabled = False
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If


    End Sub

    Private Sub picboxSoftC_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

#End Region

#Region "picboxSoftD"

    ''' <summary>
    ''' Enter key: tries to store the address from all four fields and closes with OK whatever the
    ''' parse result, as soft key C does on the last field.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        updateipaddress()
        ipaddressin.action = classipaddressin.ipaddressinaction.enter
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub picboxSoftD_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

#End Region

#Region "Key press handlers"

    ''' <summary>
    ''' Digit entry. Non-digits are marked handled. For a digit, a highlighted field is first
    ''' emptied and un-highlighted, so the first digit replaces the old value. When the field
    ''' already holds two characters, the third decides: if the three digits make a byte, entry
    ''' moves to the next field; otherwise the field is reset to 255 and highlighted again, so the
    ''' next digit replaces it.
    ''' </summary>
    Private Sub frmOBDAREX_IPEntry_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress


        Dim legalchars As String = "0123456789"

        menus.kickIdleExit(timerIdleExit)

        ' intercept all the chars that are not in the legal chars list then mark it as handled
        ' NOTE THAT KEYCHAR produced when key consumed by a control is different from KeyCode in frmmain
        If legalchars.Contains(e.KeyChar) = False Then
            e.Handled = True
        End If

        dim activetxtbox as TextBox

        dim b as byte
        If legalchars.Contains(e.KeyChar) = True Then
            activetxtbox = returnactivetxt(entryindex)
            dim activepanel as Panel = returnactivepanel(entryindex)
            ' The black background set by highlightvalue marks a field that has not been typed
            ' into since it became active.
            If activetxtbox.BackColor = Color.Black Then
                activetxtbox.Text = ""
                activetxtbox.BackColor = Me.BackColor
                activetxtbox.ForeColor = Color.Black
                activepanel.Backcolor = me.backcolor
            End If
            ' Example: the field holds 25. Typing 5 gives 255, which is valid, so entry moves on.
            ' Typing 6 gives 256, which CByte rejects, so the field becomes 255.
            If activetxtbox.Text.Length = 2 Then
                If strtobyte(activetxtbox.Text & e.KeyChar, b) Then
                    ' now key in digit for next entry index
                    entryindex += 1
                    ' Reaching 4 means the last field has just filled, so the digit is appended
                    ' here, marked handled, and the address is submitted. If it does not parse,
                    ' the index returns to 3 and the last field is highlighted again.
                    If entryindex = 4 Then
                        activetxtbox.Text &= e.KeyChar
                        e.Handled = True
                        ' treat as an enter since we have now full address field
                        If updateipaddress() Then
                            ipaddressin.action = classipaddressin.ipaddressinaction.enter
                            timerUpdateHeader.Enabled = False
                            timerIdleExit.Enabled = False
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Else
                            entryindex -= 1
                        End If
                    End If
                    ' After a successful submit the index is 4, so highlightvalue clears every
                    ' highlight and returnactivetxt falls back to the last field.
                    highlightvalue(entryindex)
                    Dim acttxt1 As TextBox
                    acttxt1 = returnactivetxt(entryindex)
                    Me.Refresh()
                    acttxt1.Focus()
                    acttxt1.SelectionStart = acttxt1.Text.Length
                Else
                    activetxtbox.Text = "255"
                    activetxtbox.SelectionStart = activetxtbox.Text.Length
                    activetxtbox.BackColor = Color.Black
                    activetxtbox.ForeColor = Color.White
                    activepanel.BackColor = Color.Black
                    e.Handled = True
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Maps an entry index to its text box. Any value other than 0, 1 or 2 gives the last field,
    ''' which covers the temporary index 4.
    ''' </summary>
    Private Function returnactivetxt(ByVal index As Integer) As TextBox

        Select Case index
            Case 0
                Return txtAddress0
            Case 1
                Return txtAddress1
            Case 2
                Return txtAddress2
            Case Else
                Return txtAddress3
        End Select

    End Function

    ''' <summary>
    ''' Same mapping for the panel behind each text box, with the same fallback to the last panel.
    ''' </summary>
    Private Function returnactivepanel(ByVal index As Integer) As Panel

        Select Case index
            Case 0
                Return paneltxtAddress0
            Case 1
                Return paneltxtAddress1
            Case 2
                Return paneltxtAddress2
            Case Else
                Return paneltxtAddress3
        End Select

    End Function


    ''' <summary>
    ''' Keyboard twins of the soft keys: F1/Escape, F2/Backspace, F3/Right and F4/Enter press A, B,
    ''' C and D, while Left, Tab, Up and Down are swallowed. While timerKeydown is running a soft
    ''' key is already down, so a further key down is ignored until release.
    ''' </summary>
    Private Sub frmOBDAREX_IPEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        menus.kickIdleExit(timerIdleExit)

        ' assert debouncing
        If timerKeydown.Enabled = True Then Exit Sub

        Select Case e.KeyCode

            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)

            Case Keys.F2, Keys.Back
                picboxSoftB_MouseDown(sender, Nothing)

            Case Keys.F3, Keys.Right
                picboxSoftC_MouseDown(sender, Nothing)

            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)

            Case Keys.Left, Keys.Tab, Keys.Up, Keys.Down
                e.Handled = True        ' otherwise the button gets pressed

        End Select

    End Sub

    ''' <summary>
    ''' Releases mirror KeyDown, so a key acts only when its release reaches the matching MouseUp
    ''' handler, which runs the click.
    ''' </summary>
    Private Sub frmOBDAREX_IPEntry_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode

            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, Nothing)

            Case Keys.F2, Keys.Back
                picboxSoftB_MouseUp(sender, Nothing)

            Case Keys.F3, Keys.Right
                picboxSoftC_MouseUp(sender, Nothing)

            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseUp(sender, Nothing)

            Case Keys.Left, Keys.Tab, Keys.Up, Keys.Down
                e.Handled = True        ' otherwise the button gets pressed


        End Select

    End Sub


#End Region

#Region "button press and release handlers"


    ''' <summary>
    ''' Press half of soft key A: shows the pressed colour and starts timerKeydown, whose running
    ''' state marks a press waiting for its release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"
        timerKeydown.Enabled = True

    End Sub

    ''' <summary>
    ''' Release half: acts only while timerKeydown is still running, that is, after a matching
    ''' press. It restores the colour, stops timerKeydown and runs the click. Soft key A also stops
    ''' the header and idle timers before quitting.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        If timerKeydown.Enabled = False Then Exit Sub        ' we have been debounced
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        timerKeydown.Enabled = False
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        picboxSoftA_Click(sender, e)

    End Sub


    ''' <summary>
    ''' Paints button A with its label taken from lang.keyrefs; the paint handlers for B, C and D
    ''' follow the same pattern with their own labels and positions.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)

    End Sub

    ''' <summary>
    ''' Same press and release pairing as soft key A, here for the reset key.
    ''' </summary>
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"
        timerKeydown.Enabled = True

    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        If timerKeydown.Enabled = False Then Exit Sub        ' we have been debounced
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        timerKeydown.Enabled = False
        picboxSoftB_Click(sender, e)

    End Sub


    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ''' <summary>
    ''' Same pairing for the next/enter key.
    ''' </summary>
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"
        timerKeydown.Enabled = True

    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        If timerKeydown.Enabled = False Then Exit Sub        ' we have been debounced
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        timerKeydown.Enabled = False
        picboxSoftC_Click(sender, e)

    End Sub


    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

        drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    ''' <summary>
    ''' Same pairing for the enter key.
    ''' </summary>
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"
        timerKeydown.Enabled = True

    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        If timerKeydown.Enabled = False Then Exit Sub        ' we have been debounced
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        timerKeydown.Enabled = False
        picboxSoftD_Click(sender, e)

    End Sub


    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        drawbutton(lang.keyrefs(16), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)

    End Sub

#End Region

#Region "paint handlers"

    ''' <summary>
    ''' Draws the menu frame, then an outline around the active field's panel, starting 3 pixels
    ''' outside its top-left corner. Example: a panel at left 100 with width 40 is outlined from x
    ''' 97 to 142. An index of 4 draws no outline.
    ''' </summary>
    Private Sub frmOBDAREX_IPEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        drawmenuframe(e.Graphics, True)
        Select Case entryindex
            Case 0
                e.Graphics.DrawRectangle(stdpen, paneltxtAddress0.Left - 3, paneltxtAddress0.Top - 3, paneltxtAddress0.Width + 5, paneltxtAddress0.Height + 5)
            Case 1
                e.Graphics.DrawRectangle(stdpen, paneltxtAddress1.Left - 3, paneltxtAddress1.Top - 3, paneltxtAddress1.Width + 5, paneltxtAddress1.Height + 5)
            Case 2
                e.Graphics.DrawRectangle(stdpen, paneltxtAddress2.Left - 3, paneltxtAddress2.Top - 3, paneltxtAddress2.Width + 5, paneltxtAddress2.Height + 5)
            Case 3
                e.Graphics.DrawRectangle(stdpen, paneltxtAddress3.Left - 3, paneltxtAddress3.Top - 3, paneltxtAddress3.Width + 5, paneltxtAddress3.Height + 5)
        End Select

    End Sub

    Private Sub txtValue_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        If txtAddress0.Text <> "" Then
            If Len(txtAddress0.Text) = 1 Then
                If state = classnumin.states.negative Then state += 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' When the form gains focus, field 0 is shown white on black with the caret after its text;
    ''' its panel is not recoloured here.
    ''' </summary>
    Private Sub frmOBDAREX_IPEntry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus

        Me.txtAddress0.BackColor = Color.Black
        Me.txtAddress0.ForeColor = Color.White
        txtAddress0.SelectionStart = txtAddress0.Text.Length

    End Sub

    ''' <summary>
    ''' Measures the new title in the label's font and calls trimstring, with an ellipsis and a
    ''' 2-pixel margin, only when the text is wider than the label.
    ''' </summary>
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged

        Dim titlegraphics As Graphics = Me.CreateGraphics
        If titlegraphics.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(titlegraphics, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)

        End If
        titlegraphics.Dispose()

    End Sub

    ''' <summary>
    ''' Releases the Graphics created in Load.
    ''' </summary>
    Private Sub frmOBDAREX_IPEntry_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

        g.Dispose()

    End Sub

#End Region



End Class
