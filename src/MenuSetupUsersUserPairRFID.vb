' Shows a dialog that waits for an RFID tag and pairs it with the user at userindex. Load fills
' the caption with the user's name and starts four timers: polling, a 500 ms symbol flash, header
' refresh and idle exit. Closing stops all four. The polling tick reads a tag and uses
' users.findtagid to check that no other user holds it, then closes with OK and a result of
' pairsuccessful or notunique. The soft keys act on release through their mouse handlers, which
' F1/Escape and F4/Enter also drive: A closes with Cancel, and D clears the user's tag and closes
' with OK.
Imports System.Text

Public Class MenuSetupUsersUserPairRFID


    Private presetmenuindex As Integer = 0
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Zero-based index into users.member; it must be set before the form loads, since Load reads
    ''' the user's name from it and both pairing and clearing write that user's tagid.
    ''' </summary>
    Public userindex As Integer
    ''' <summary>
    ''' Read by the caller after the dialog closes, because a pairing, a duplicate tag and a
    ''' clearing all close with OK and only this value tells them apart.
    ''' </summary>
    Public result As results

    Public Enum results
        ''' <summary>
        ''' Set by soft key A, by soft key D and by idle exit; D returns it with OK, the other two
        ''' with Cancel.
        ''' </summary>
        quit
        pairsuccessful
        notunique
    End Enum

    ''' <summary>
    ''' Alternates between 0 and 1 to pick which of two symbol frames is drawn.
    ''' </summary>
    Private rfidflashingframe As Byte
    ''' <summary>
    ''' When set, the next key release is swallowed and the flag cleared, so that release fires no
    ''' soft-key action.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Stops every timer so none ticks on a closing form, where the polling tick could still change
    ''' the user's tag or the idle tick could reset the result.
    ''' </summary>
    Private Sub MenuSetupUsersUserPairRFID_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        timerRFIDSymbolFlash.Enabled = False
        timerCheckRFID.Enabled = False
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

    End Sub

    Private Sub MenuSetupUsersUserPairRFID_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sb As StringBuilder
        DialogResult = Windows.Forms.DialogResult.None   'a shown-again form keeps its last one under Mono
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour

        sb = New StringBuilder
        ' The format string from lang.dialogsnext takes the user's name as its first argument.
        labPairRFIDCaption.Text = sb.AppendFormat(lang.dialogsnext(157, 1), users.member(userindex).name).ToString

        labPairRFIDCaption.Font = stdfont
        labTitle.Text = lang.names(168)  'Pair RFID
        rfidpurge()

        setuptext(True)
        ' setuptext replaces the title with menus.title, so the Pair RFID name has to be set again
        ' afterwards.
        labTitle.Text = lang.names(168)   'Pair RFID
        timerCheckRFID.Enabled = True
        rfidpurge()
        timerRFIDSymbolFlash.Interval = 500
        timerRFIDSymbolFlash.Enabled = True
        ' Starting at 0, the direct call below flips it to 1, so the first frame comes from x = 72
        ' and later ticks alternate between 36 and 72.
        rfidflashingframe = 0
        timerRFIDSymbolFlash_Tick(Nothing, Nothing)  'draw the first frame
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Applies preset menu 0 to the title label and takes the title text from menus.title; init is
    ''' passed straight through to presetmenu.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        menus.presetmenu(presetmenuindex, labTitle, init)
        labTitle.Font = stdfont
        labTitle.Text = menus.title
    End Sub

    'ui.
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                Call Me.picboxSoftA_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F2
                Call Me.picboxSoftB_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F3
                Call Me.picboxSoftC_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                Call Me.picboxSoftD_MouseDown(sender, Nothing)
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' A key release reaches the same Click routine as a mouse release, through the matching
        ' MouseUp handler.
        If Not Me.buttonheld Then
            menus.kickIdleExit(timerIdleExit)
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    Call Me.picboxSoftA_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F2
                    Call Me.picboxSoftB_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F3
                    Call Me.picboxSoftC_MouseUp(sender, Nothing)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    Call Me.picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        result = results.quit
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Clears any existing pairing; unlike soft key A, the caller sees OK together with result
        ' quit.
        users.member(userindex).tagid = ""
        result = results.quit
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Each MouseDown only colours its key and restarts the idle countdown; the action runs from
    ''' MouseUp through the Click routine, so keys act on release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Call drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub


    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

    End Sub


    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Call drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Redraws the header into the shared bitmap and reassigns it so the picture box shows the
    ''' refreshed image.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuSetupUsersUserPairRFID_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub


    Private Sub timerCheckRFID_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCheckRFID.Tick
        ' Starts as True because a nonzero value converts to True; it turns False only when the
        ' tag already belongs to a different user.
        Dim loaded As Boolean = 1

        Dim buffer(15) As Byte
        Dim tagid As String = ""
        ' The timer stays off while a read is handled so ticks cannot overlap, and it is restarted
        ' at the end only if no tag has closed the dialog.
        timerCheckRFID.Enabled = False
        If RFID_Status() Then

            RFID_Read(17, buffer)
            ' Bytes 1 through 10 of the record become the tag string, and the substring keeps its
            ' first 10 characters.
            tagid = convertarrayofbytestostring(buffer, 1, 10)
            Dim id As Integer = 0
            tagid = tagid.Substring(0, 10)  '' drop the un-important spare in the record

            'check the Tag is unique....
            users.findtagid(tagid, id, False)
            ' findtagid gives a 1-based position, or 0 for no match; for example id 3 becomes
            ' index 2. A match at this user's own index still counts as unique, so reading the
            ' same tag again re-pairs it.
            If (id > 0) Then  'if not 0 is the number found
                id -= 1   'convert to users array index
                If Not userindex = id Then loaded = False
            End If

            If loaded Then
                users.member(userindex).tagid = tagid
                result = results.pairsuccessful
            Else
                result = results.notunique
            End If
            ' Both outcomes close with OK; the caller distinguishes them by result.
            DialogResult = Windows.Forms.DialogResult.OK
        End If
        If Not DialogResult = Windows.Forms.DialogResult.OK Then timerCheckRFID.Enabled = True
    End Sub

    Private WithEvents timerRFIDSymbolFlash As New Timer
    Private WithEvents timerIdleExit As New Timer

    Private Sub timerRFIDSymbolFlash_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFIDSymbolFlash.Tick

        Dim tempbitmap As Bitmap
        Dim tempgraphic As Graphics
        Dim srcrect, dstrect As Rectangle

        ' A fresh bitmap is built on each tick and handed to the picture box, which then owns it
        ' until the next tick disposes it.
        tempbitmap = New Bitmap(picRFIDSymbol.Width, picRFIDSymbol.Height)
        tempgraphic = Graphics.FromImage(tempbitmap)

        rfidflashingframe = rfidflashingframe Xor 1   '0 to 1
        tempgraphic.Clear(globals.backgroundcolour)

        ' Frames are 36 by 26 cells in the row at y = 78 of the symbol sheet: frame 0 uses x = 36
        ' and frame 1 uses x = 72, and each is drawn at 31,7 in the picture box.
        srcrect = New Rectangle((1 + rfidflashingframe) * 36, 78, 36, 26)
        dstrect = New Rectangle(31, 7, 36, 26)
        Using sym As Bitmap = My.Resources.bm_RFIDsymbols
            tempgraphic.DrawImage(sym, dstrect, srcrect, GraphicsUnit.Pixel)
        End Using

        ' The new image is assigned before the old one is disposed, so the picture box never holds
        ' a disposed bitmap.
        Dim oldimage As Image = picRFIDSymbol.Image
        picRFIDSymbol.Image = tempbitmap
        If oldimage IsNot Nothing Then oldimage.Dispose()
        tempgraphic.Dispose()
    End Sub
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        ' After menus.actionIdleExit runs, the form closes as if soft key A were pressed, giving
        ' quit with Cancel.
        menus.actionIdleExit()
        Me.picboxSoftA_Click(Nothing, Nothing)

    End Sub
End Class
